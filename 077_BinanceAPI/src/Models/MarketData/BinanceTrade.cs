namespace BinanceAPI.Models.MarketData;

/// <summary>
/// A public trade: from the trades REST calls or the "trade" stream. Read by
/// BinanceTradeJsonConverter; base of BinanceAggregatedTrade.
/// </summary>
public class BinanceTrade
{
    public string Symbol { get; set; }
    public long Id { get; set; }
    public decimal Price { get; set; }
    public decimal Quantity { get; set; }
    public long BuyerOrderId { get; set; }
    public long SellerOrderId { get; set; }
    public long Time { get; set; }
    public long EventTime { get; set; }
    public bool IsBuyerMarketMaker { get; set; }
    /// <summary>
    /// Futures trade stream "X": MARKET, or INSURANCE_FUND/ADL/NA (see BinanceTradeReason).
    /// </summary>
    public string Reason { get; set; }

    public override string ToString() => $"{Symbol} | {Id} | {Quantity} @ {Price}";
}
