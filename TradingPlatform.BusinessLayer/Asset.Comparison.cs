namespace TradingPlatform.BusinessLayer;

public partial class Asset : IComparable<Asset>
{
    /// <summary>Orders assets by id: -1, 0 or 1 (a missing asset comes first).</summary>
    public int CompareTo(Asset other)
    {
        if (other is null)
            return 1;

        return Math.Sign(string.CompareOrdinal(this.Id, other.Id));
    }
}
