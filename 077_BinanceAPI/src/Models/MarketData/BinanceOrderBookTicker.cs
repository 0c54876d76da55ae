namespace BinanceAPI.Models.MarketData;

/// <summary>
/// Best bid and ask of a symbol (bookTicker REST call or stream). Read by BinanceOrderBookTickerJsonConverter.
/// </summary>
public class BinanceOrderBookTicker
{
    public string Symbol { get; set; }
    public decimal BidPrice { get; set; }
    public decimal BidQuantity { get; set; }
    public decimal AskPrice { get; set; }
    public decimal AskQuantity { get; set; }

    public override string ToString() => $"{Symbol} | {BidQuantity} @ {BidPrice} / {AskQuantity} @ {AskPrice}";
}
