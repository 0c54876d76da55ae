// Stands in for: the Intrinio .NET SDK's option models (Intrinio.SDK.Model): options, expirations and the chain with
// prices. Only the members the 018 vendor reads.
namespace Intrinio.SDK.Model
{
    public class Option
    {
        public string Id { get; set; }
        public string Ticker { get; set; }
        public string Code { get; set; }
        public string Expiration { get; set; }
        public decimal? Strike { get; set; }
        public string Type { get; set; }
    }

    public class ApiResponseOptions
    {
        public List<Option> Options { get; set; } = new();
    }

    public class ApiResponseOptionsExpirations
    {
        public List<string> Expirations { get; set; } = new();
    }

    public class OptionPrice
    {
        public decimal? Close { get; set; }
        public decimal? CloseBid { get; set; }
        public decimal? CloseAsk { get; set; }
        public decimal? Volume { get; set; }
        public decimal? OpenInterest { get; set; }
        public int? Trades { get; set; }
    }

    public class OptionChain
    {
        public Option Option { get; set; }
        public OptionPrice Price { get; set; }
    }

    public class ApiResponseOptionsChain
    {
        public List<OptionChain> Chain { get; set; } = new();
    }
}
