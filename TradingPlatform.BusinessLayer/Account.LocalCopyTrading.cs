namespace TradingPlatform.BusinessLayer;

/// <summary>An account's id with its connection's; accounts order by name in a selector (a combo item's value).</summary>
public partial class Account : IComparable
{
    public AccountComplexIdentifier ComplexId => new() { AccountId = this.Id, ConnectionId = this.ConnectionId };

    public int CompareTo(object obj) => obj is Account other
        ? string.Compare(this.Name, other.Name, StringComparison.Ordinal) is var byName and not 0 ? byName : string.Compare(this.Id, other.Id, StringComparison.Ordinal)
        : 1;
}
