namespace TradingPlatform.BusinessLayer.Utils.EqualityComparers;

/// <summary>Two lists are equal when they hold equal items (by the given comparer) in the same order.</summary>
public class ListEqualityComparer<T> : IEqualityComparer<IEnumerable<T>>
{
    private readonly IEqualityComparer<T> itemComparer;

    public ListEqualityComparer(IEqualityComparer<T> itemComparer) => this.itemComparer = itemComparer ?? EqualityComparer<T>.Default;

    public bool Equals(IEnumerable<T> x, IEnumerable<T> y)
    {
        if (ReferenceEquals(x, y))
            return true;
        if (x is null || y is null)
            return false;
        return x.SequenceEqual(y, this.itemComparer);
    }

    public int GetHashCode(IEnumerable<T> list)
    {
        var hash = new HashCode();
        if (list != null)
            foreach (var item in list)
                hash.Add(item is null ? 0 : this.itemComparer.GetHashCode(item));
        return hash.ToHashCode();
    }
}
