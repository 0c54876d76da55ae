// Stands in for: the Intrinio .NET SDK's forex models (Intrinio.SDK.Model): currencies, pairs and prices. Only the
// members the 018 vendor reads.
namespace Intrinio.SDK.Model
{
    public class ForexCurrency
    {
        public string Code { get; set; }
        public string Name { get; set; }
    }

    public class ApiResponseForexCurrencies
    {
        public List<ForexCurrency> Currencies { get; set; } = new();
    }

    public class ForexPair
    {
        public string Code { get; set; }
        public string BaseCurrency { get; set; }
        public string QuoteCurrency { get; set; }
    }

    public class ApiResponseForexPairs
    {
        public List<ForexPair> Pairs { get; set; } = new();
    }

    public class ForexPrice
    {
        public string OccurredAt { get; set; }
        public decimal? OpenBid { get; set; }
        public decimal? HighBid { get; set; }
        public decimal? LowBid { get; set; }
        public decimal? CloseBid { get; set; }
        public decimal? OpenAsk { get; set; }
        public decimal? HighAsk { get; set; }
        public decimal? LowAsk { get; set; }
        public decimal? CloseAsk { get; set; }
        public int? TotalTicks { get; set; }
    }

    public class ApiResponseForexPrices
    {
        public List<ForexPrice> Prices { get; set; } = new();
    }
}
