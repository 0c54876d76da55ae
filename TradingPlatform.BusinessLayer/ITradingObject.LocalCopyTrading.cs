namespace TradingPlatform.BusinessLayer;

public partial interface ITradingObject
{
    /// <summary>The connection the object belongs to: its symbol's, else its account's (a position, a trade keep their own).</summary>
    string ConnectionId => this.Symbol?.ConnectionId ?? this.Account?.ConnectionId;
}

public partial interface ITradingObject
{
    /// <summary>The object's side (a position's, an order's, a trade's).</summary>
    Side Side { get; }
}
