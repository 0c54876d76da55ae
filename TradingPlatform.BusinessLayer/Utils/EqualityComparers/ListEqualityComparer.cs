namespace TradingPlatform.BusinessLayer.Utils.EqualityComparers;

/// <summary>Two lists are equal when they hold equal items (by the given comparer) in the same order.</summary>
/// <summary>Two lists are equal when they hold equal items (by the item comparer) in the same order; both null are
/// equal, one null is not (046's panels set their item lists through it, so an unchanged list raises no update).</summary>
public class ListEqualityComparer<T> : IEqualityComparer<IEnumerable<T>>
{
    private readonly IEqualityComparer<T> itemComparer;

    public ListEqualityComparer(IEqualityComparer<T> itemComparer) => this.itemComparer = itemComparer ?? EqualityComparer<T>.Default;

    public bool Equals(IEnumerable<T> x, IEnumerable<T> y)
    {
        if (ReferenceEquals(x, y))
            return true;
        if (x is null || y is null)
        if (x == null || y == null)
            return false;
        return x.SequenceEqual(y, this.itemComparer);
    }

    public int GetHashCode(IEnumerable<T> list)
    {
        var hash = new HashCode();
        if (list != null)
            foreach (var item in list)
                hash.Add(item is null ? 0 : this.itemComparer.GetHashCode(item));
    public int GetHashCode(IEnumerable<T> obj)
    {
        if (obj == null)
            return 0;
        var hash = new HashCode();
        foreach (var item in obj)
            hash.Add(item == null ? 0 : this.itemComparer.GetHashCode(item));
        return hash.ToHashCode();
    }
}
