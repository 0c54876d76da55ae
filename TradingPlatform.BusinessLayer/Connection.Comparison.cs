namespace TradingPlatform.BusinessLayer;

/// <summary>Connections order by name (a drop-down item holds the connection as its comparable value).</summary>
public partial class Connection : IComparable
{
    public int CompareTo(object obj) => obj is Connection other ? string.Compare(this.Name, other.Name, StringComparison.Ordinal) : 1;
}
