namespace TradingPlatform.BusinessLayer;

/// <summary>Exchanges sort by their shown name (then id); a missing one sorts last.</summary>
public partial class Exchange : IComparable<Exchange>
{
    public int CompareTo(Exchange other)
    {
        if (other == null)
            return -1;
        int byName = string.Compare(this.ExchangeName, other.ExchangeName, StringComparison.CurrentCulture);
        return byName != 0 ? byName : string.CompareOrdinal(this.Id, other.Id);
    }
}
