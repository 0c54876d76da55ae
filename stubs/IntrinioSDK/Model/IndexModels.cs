// Stands in for: the Intrinio .NET SDK's index models (Intrinio.SDK.Model): stock-market, economic and SIC indices,
// their search results and historical data. Only the members the 018 vendor reads.
namespace Intrinio.SDK.Model
{
    public class IndexSummary
    {
        public string Id { get; set; }
        public string Symbol { get; set; }
        public string Name { get; set; }
    }

    public class ApiResponseIndicesSearch
    {
        public List<IndexSummary> Indices { get; set; } = new();
    }

    public class IndexDetails : IndexSummary
    {
        public string UpdateFrequency { get; set; }
        public string Continent { get; set; }
        public string Country { get; set; }
    }

    public class HistoricalData
    {
        public DateTime? Date { get; set; }
        public decimal? Value { get; set; }
    }

    public class ApiResponseIndexHistoricalData
    {
        public List<HistoricalData> HistoricalData { get; set; } = new();
    }
}
