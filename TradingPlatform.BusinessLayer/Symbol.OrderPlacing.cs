namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>How the symbol's fills make positions; Default leaves it to the account.</summary>
    public NettingType NettingType { get; internal set; } = NettingType.Default;

    /// <summary>A symbol of a connection is real; one without a connection is a placeholder.</summary>
    public BusinessObjectState State => this.Connection == null ? BusinessObjectState.Fake : BusinessObjectState.Real;

    /// <summary>Whether the other symbol is this one (the same id on the same connection).</summary>
    public bool IsSameAs(Symbol other)
        => other != null && (ReferenceEquals(this, other) || (this.Id == other.Id && this.ConnectionId == other.ConnectionId));

    /// <summary>The id of the symbol that orders of this one trade on, where it is another one (none here).</summary>
    public bool TryGetTradingSymbolId(out string tradingSymbolId)
    {
        tradingSymbolId = null;
        return false;
    }

    /// <summary>The order types the symbol's connection allows for the usage (any of its flags).</summary>
    public IList<OrderType> GetAlowedOrderTypes(OrderTypeUsage usage)
        => this.Connection?.OrderTypes.Where(t => (t.Usage & usage) != 0).ToList() ?? new List<OrderType>();
}
