// The replies of the beta fundamentals endpoints that NorbefenHttpClientExtensions wraps: a JSON array with one report
// per symbol, each carrying results whose tables hold the report. The report builders that read the tables are left
// out of this build (see ElraZo.csproj), so the tables carry no members here.
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals
{
    public sealed class FundamentalReportRootObject<T>
    {
        [JsonPropertyName("request")] public string Request { get; set; }
        [JsonPropertyName("type")] public string Type { get; set; }
        [JsonPropertyName("results")] public FundamentalReportResults<T>[] Results { get; set; }
    }

    public sealed class FundamentalReportResults<T>
    {
        [JsonPropertyName("type")] public string Type { get; set; }
        [JsonPropertyName("id")] public string Id { get; set; }
        [JsonPropertyName("tables")] public T Tables { get; set; }
    }

    public sealed class PriceStatisticsTables { }
    public sealed class DividendsTables { }
    public sealed class CompanyProfileTable { }
    public sealed class CorporateActionInformationTable { }
    public sealed class FinancialInformationTable { }
}
