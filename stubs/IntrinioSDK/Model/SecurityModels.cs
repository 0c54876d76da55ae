// Stands in for: the Intrinio .NET SDK's security models (Intrinio.SDK.Model): search results, a security, its
// realtime price, stock prices, interval prices and trades. Only the members the 018 vendor reads.
namespace Intrinio.SDK.Model
{
    public class SecuritySummary
    {
        public string Id { get; set; }
        public string Ticker { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
    }

    public class ApiResponseSecuritiesSearch
    {
        public List<SecuritySummary> Securities { get; set; } = new();
    }

    public class Security : SecuritySummary
    {
        public string Currency { get; set; }
        public decimal? RoundLotSize { get; set; }
        public string ShareClass { get; set; }
        public string ExchangeTicker { get; set; }
        public string CompositeTicker { get; set; }
        public string Figi { get; set; }
        public string CompositeFigi { get; set; }
        public string ShareClassFigi { get; set; }
        public string FigiUniqueid { get; set; }
        public string Cik { get; set; }
        public bool? Delisted { get; set; }
    }

    public class RealtimeStockPrice
    {
        public DateTime? UpdatedOn { get; set; }
        public decimal? LastPrice { get; set; }
        public decimal? BidPrice { get; set; }
        public decimal? BidSize { get; set; }
        public decimal? AskPrice { get; set; }
        public decimal? AskSize { get; set; }
        public decimal? OpenPrice { get; set; }
        public decimal? HighPrice { get; set; }
        public decimal? LowPrice { get; set; }
        public decimal? ExchangeVolume { get; set; }
    }

    public class StockPriceSummary
    {
        public DateTime? Date { get; set; }
        public decimal? Open { get; set; }
        public decimal? High { get; set; }
        public decimal? Low { get; set; }
        public decimal? Close { get; set; }
        public decimal? Volume { get; set; }
    }

    public class ApiResponseSecurityStockPrices
    {
        public List<StockPriceSummary> StockPrices { get; set; } = new();
    }

    public class StockPriceInterval
    {
        public DateTime? Time { get; set; }
        public decimal? Open { get; set; }
        public decimal? High { get; set; }
        public decimal? Low { get; set; }
        public decimal? Close { get; set; }
        public decimal? Volume { get; set; }
    }

    public class ApiResponseSecurityIntervalPrices
    {
        public List<StockPriceInterval> Intervals { get; set; } = new();
    }

    public class SecurityTrade
    {
        public DateTime? Timestamp { get; set; }
        public decimal? Price { get; set; }
        public decimal? Size { get; set; }
    }

    public class ApiResponseSecurityTrades
    {
        public List<SecurityTrade> Trades { get; set; } = new();
    }
}
