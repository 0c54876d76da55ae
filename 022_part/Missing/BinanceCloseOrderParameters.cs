namespace BinanceVendor.Models;

using TradingPlatform.BusinessLayer;

/// <summary>
/// An order that closes a position when its price is reached: symbol, side, the exchange's order type, the stop price
/// and the quantity (the futures factory BinanceOrderFactory builds it; the close-order workers turn it into the exchange's order).
/// Written from its callers.
/// </summary>
internal record BinanceCloseOrderParameters(string Symbol, Side Side, string OrderType, decimal Price, decimal Quantity);
