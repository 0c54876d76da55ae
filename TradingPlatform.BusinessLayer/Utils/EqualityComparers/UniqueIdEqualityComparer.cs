namespace TradingPlatform.BusinessLayer.Utils.EqualityComparers;

/// <summary>Two objects are equal when they have the same unique id.</summary>
public class UniqueIdEqualityComparer : IEqualityComparer<IUniqueID>
{
    public bool Equals(IUniqueID x, IUniqueID y) => ReferenceEquals(x, y) || x != null && y != null && x.UniqueId == y.UniqueId;

    public int GetHashCode(IUniqueID obj) => obj?.UniqueId?.GetHashCode() ?? 0;
}
