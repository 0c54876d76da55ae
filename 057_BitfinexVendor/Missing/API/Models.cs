// The Bitfinex API library's models (Bitfinex.API.Models), absent from the repository: written from what
// BitfinexMarketDataVendor reads of them. Prices and amounts keep the exchange's decimals; times are Unix
// milliseconds (trades, candles) or UTC DateTimes (derivative statuses), as the exchange's public API sends them.
namespace Bitfinex.API.Models
{
    /// <summary>A trading pair's details (REST v1 symbols_details). Pair is upper case, without the "t" prefix.</summary>
    public class BitfinexSymbolDetails
    {
        public string Pair { get; set; }
        public int PricePrecision { get; set; }
        public double InitialMargin { get; set; }
        public double MinimumMargin { get; set; }
        public double MaximumOrderSize { get; set; }
        public double MinimumOrderSize { get; set; }
        public string Expiration { get; set; }
        public bool AllowMargin { get; set; }
    }

    /// <summary>A trading ticker (REST v2 tickers, WebSocket "ticker"). Pair is the full symbol, e.g. "tBTCUSD".</summary>
    public class BitfinexTicker
    {
        public string Pair { get; set; }
        public decimal Bid { get; set; }
        public decimal BidSize { get; set; }
        public decimal Ask { get; set; }
        public decimal AskSize { get; set; }
        public decimal DailyChange { get; set; }
        public decimal DailyChangePercent { get; set; }
        public decimal LastPrice { get; set; }
        public decimal Volume { get; set; }
        public decimal High { get; set; }
        public decimal Low { get; set; }
    }

    /// <summary>A trade; a negative amount is a sell. Timestamp in Unix milliseconds.</summary>
    public class BitfinexTrade
    {
        public string Pair { get; set; }
        public long Id { get; set; }
        public long Timestamp { get; set; }
        public decimal Amount { get; set; }
        public decimal Price { get; set; }
    }

    /// <summary>A candle; Timestamp (Unix milliseconds) is its start.</summary>
    public class BitfinexCandle
    {
        public long Timestamp { get; set; }
        public decimal Open { get; set; }
        public decimal Close { get; set; }
        public decimal High { get; set; }
        public decimal Low { get; set; }
        public decimal Volume { get; set; }
    }

    /// <summary>A book level: a positive amount is a bid, a negative one an ask; Count 0 removes the level.</summary>
    public class BitfinexBookItem
    {
        public string Pair { get; set; }
        public decimal Price { get; set; }
        public int Count { get; set; }
        public decimal Amount { get; set; }
    }

    /// <summary>A derivative's status (REST v2 status/deriv). Symbol is the full key, e.g. "tBTCF0:USTF0".</summary>
    public class BitfinexDerivativeStatus
    {
        public string Symbol { get; set; }
        public DateTime Timestamp { get; set; }
        public double? DerivPrice { get; set; }
        public double? SpotPrice { get; set; }
        public double? InsuranceFundBalance { get; set; }
        public DateTime NextFundingTimestamp { get; set; }
        public double? NextFundingAccrued { get; set; }
        public double? NextFundingStep { get; set; }
        public double? CurrentFunding { get; set; }
        public double? MarkPrice { get; set; }
        public double? OpenInterest { get; set; }
        public double? ClampMin { get; set; }
        public double? ClampMax { get; set; }
    }

    /// <summary>Data of the public WebSocket: one of ticker, book snapshot, book level or trade.</summary>
    public class BitfinexEventArgs : EventArgs
    {
        public BitfinexTicker Ticker { get; set; }
        public IReadOnlyCollection<BitfinexBookItem> Book { get; set; }
        public BitfinexBookItem BookItem { get; set; }
        public BitfinexTrade Trade { get; set; }

        /// <summary>True for the first message of a subscription (the channel's snapshot).</summary>
        public bool IsSnapshotData { get; set; }
    }

    public class BitfinexErrorEventArgs : EventArgs
    {
        public BitfinexErrorEventArgs(Exception exception) => Exception = exception;

        public Exception Exception { get; }
    }
}

namespace Bitfinex.API.Models.Requests
{
    /// <summary>The window of a derivative status history request (Unix milliseconds).</summary>
    public class BitfinexDerivativeStatusHistoryRequest
    {
        public long? Start { get; set; }
        public long? End { get; set; }
        public int? Limit { get; set; }
    }
}
