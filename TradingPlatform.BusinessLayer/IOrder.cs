namespace TradingPlatform.BusinessLayer;

/// <summary>What every kind of order shows: a working order, a state of the order history, a local order.</summary>
public partial interface IOrder : ITradingObject
{
    string Id { get; }

    /// <summary>The connection the order belongs to: its symbol's, else its account's (a working order keeps its own).</summary>
    string ConnectionId => this.Symbol?.ConnectionId ?? this.Account?.ConnectionId;

    Side Side { get; }
    string OrderTypeId { get; }
    OrderType OrderType { get; }
    double Price { get; }
    double TriggerPrice { get; }
    double TrailOffset { get; }
    double TotalQuantity { get; }
    double RemainingQuantity { get; }
    TimeInForce TimeInForce { get; }
    string GroupId { get; }
    string PositionId { get; }
}
