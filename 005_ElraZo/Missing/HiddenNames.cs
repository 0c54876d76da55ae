// The name the left-out statement reports (ElraZo.StatementReports.cs) give, in the hidden namespace 낤, to the REST
// financials call (NorbefenHttpClientExtensions.GetFinancials); ElraZo.StreamingRequests.cs imports the namespace.
using System.Net.Http;
using ElraZo.RestApi;
using ElraZo.RestApi.Models.Fundamentals;

namespace 낤
{
    internal static class 낤냟
    {
        internal static FundamentalReportRootObject<FinancialInformationTable>[] 낰(HttpClient client, string[] symbols, CancellationToken token) => client.GetFinancials(symbols, token);
    }
}
