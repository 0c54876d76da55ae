namespace TradingPlatform.BusinessLayer;

/// <summary>
/// What an order type is used for, as flags (callers test them with HasFlag): opening orders, closing a position
/// (SL/TP), or both.
/// </summary>
[Flags]
public enum OrderTypeUsage
{
    Order = 1,
    Position = 2,
    All = Order | Position,

    // 046's order entry: close (reverse) orders, the order types of a new order
    CRT = CloseOrder,
    Default = Order,
    Regular = Order,
    /// <summary>Used only to close a position (e.g. a stop loss or take profit).</summary>
    CloseOrder = Position,
    TPnSL = Position,
    Trading = Order,
    CreateOrder = Order,
    SLTP = Position, // the orders panel's name for order types that can close a position
    // the chart trading tools' names
    Brackets = Position,
    Create = Order, // the copy-trading panel's name (lct)
    Manual = Order, // the ladder's SL tool (src/_): an order type the user places by hand
}
