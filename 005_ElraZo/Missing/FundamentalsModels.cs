// The replies of the beta fundamentals endpoints that NorbefenHttpClientExtensions wraps: a JSON array with one report
// per symbol, each carrying results whose tables hold the report. The report builders that read the tables are left
// out of this build (see ElraZo.csproj), so the tables carry no members here. ElraZo.9's financial and earnings
// builders (낗, 냕; nothing in this build calls them) read another shape: statement and earning entries on the result,
// each holding EarningReports values with plain figures and a Ratios table; those members are below, written from
// their reads. The JSON names of that shape are not in the repository, so the members carry their C# names.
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
        public FinancialReportEntry[] FinancialStatement { get; set; }
        public FinancialReportEntry[] Earning { get; set; }
    }

    public sealed class FinancialReportEntry
    {
        public EarningReports[] Values { get; set; }
    }

    public partial class EarningReports
    {
        public string PeriodDate { get; set; }
        public string Link { get; set; }
        public string Year { get; set; }
        public string FiscalMonth { get; set; }
        public string FiscalQuarter { get; set; }
        public string DocType { get; set; }
        public string AuditInformation { get; set; }
        public double EPSDiluted { get; set; }
        public double EPSBasic { get; set; }
        public double Revenue { get; set; }
        public double OperatingExpense { get; set; }
        public double EBITDA { get; set; }
        public double IncomeTax { get; set; }
        public double CostOfRevenue { get; set; }
        public double GrossIncome { get; set; }
        public double NetIncome { get; set; }
        public double FreeCashFlow { get; set; }
        public double NetCash { get; set; }
        public double RetainedEarnings { get; set; }
        public double IncomeAfterTax { get; set; }
        public double FederalIncomeTax { get; set; }
        public double TaxesPayable { get; set; }
        public double TAccountsPayable { get; set; }
        public double DividendsPayable { get; set; }
        public EarningReportRatios Ratios { get; set; }
    }

    public sealed class EarningReportRatios
    {
        public double EPSDiluted { get; set; }
        public double EPSBasic { get; set; }
        public double Revenue { get; set; }
        public double OperatingExpense { get; set; }
        public double SalesGeneralAndAdmin { get; set; }
        public double ResearchAndDevelopment { get; set; }
        public double EBITDA { get; set; }
        public double IncomeTax { get; set; }
        public double CostOfRevenue { get; set; }
        public double GrossIncome { get; set; }
        public double NetIncome { get; set; }
        public double FreeCashFlow { get; set; }
        public double NetCash { get; set; }
        public double RetainedEarnings { get; set; }
        public double IncomeAfterTax { get; set; }
        public double FederalIncomeTax { get; set; }
        public double TaxesPayable { get; set; }
        public double AccountsPayable { get; set; }
        public double DividendsPayable { get; set; }
    }

    public sealed class PriceStatisticsTables { }
    public sealed class DividendsTables { }
    public sealed class CompanyProfileTable { }
    public sealed class CorporateActionInformationTable { }
    public sealed class FinancialInformationTable { }
}
