namespace TradingPlatform.BusinessLayer;

/// <summary>Connections order by name in a selector (a combo item's value).</summary>
public partial class ConnectionInfo : IComparable
{
    public int CompareTo(object obj) => obj is ConnectionInfo other
        ? string.Compare(this.Name, other.Name, StringComparison.Ordinal) is var byName and not 0 ? byName : string.Compare(this.Id, other.Id, StringComparison.Ordinal)
        : 1;
}
