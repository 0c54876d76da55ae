namespace BinanceAPI.Models.MarketData;

/// <summary>
/// A kline (candle). Read by BinanceBarJsonConverter from the REST array or the kline stream event.
/// </summary>
public class BinanceBar
{
    public string Symbol { get; set; }
    public long OpenTime { get; set; }
    public decimal Open { get; set; }
    public decimal High { get; set; }
    public decimal Low { get; set; }
    public decimal Close { get; set; }
    public decimal Volume { get; set; }
    public long CloseTime { get; set; }
    public decimal QuoteAssetVolume { get; set; }
    public int NumberOfTrades { get; set; }
    public decimal TakerBuyBaseAssetVolume { get; set; }
    public decimal TakerBuyQuoteAssetVolume { get; set; }
    /// <summary>
    /// Stream only: true once the kline's interval has ended.
    /// </summary>
    public bool IsClosed { get; set; }

    public override string ToString() => $"{Symbol} | {OpenTime} | O {Open} H {High} L {Low} C {Close} V {Volume}";
}
