// The replies of the beta fundamentals endpoints that NorbefenHttpClientExtensions wraps: a JSON array with one report
// per symbol, each carrying results whose tables hold the report. The ratios' tables are the part's RatioTable; the
// corporate actions' tables (stock splits and mergers, the names ElraZo.ValuationAndCorporateActionReports reads) carry what Missing/Reports.cs reads;
// the other builders that read tables are left out of this build (see ElraZo.csproj), so their tables carry no members. ElraZo.FinancialReportsAndStreams's financial and earnings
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
    /// <summary>The corporate actions reply's tables: the share class's stock splits (by ex-date) and a merger or acquisition.</summary>
    public sealed class CorporateActionInformationTable
    {
        [JsonPropertyName("stock_splits")] public Dictionary<string, StockSplit> StockSplits { get; set; }
        [JsonPropertyName("mergers_and_acquisitions")] public MergersAndAcquisitions MergersAndAcquisitions { get; set; }
    }

    public sealed class StockSplit
    {
        [JsonPropertyName("share_class_id")] public string ShareClassId { get; set; }
        [JsonPropertyName("ex_date")] public string ExDate { get; set; }
        [JsonPropertyName("adjustment_factor")] public double AdjustmentFactor { get; set; }
        [JsonPropertyName("split_from")] public double SplitFrom { get; set; }
        [JsonPropertyName("split_to")] public double SplitTo { get; set; }
        [JsonPropertyName("split_type")] public string SplitType { get; set; }
    }

    public sealed class MergersAndAcquisitions
    {
        [JsonPropertyName("acquired_company_id")] public string AcquiredCompanyId { get; set; }
        [JsonPropertyName("parent_company_id")] public string ParentCompanyId { get; set; }
        [JsonPropertyName("cash_amount")] public double CashAmount { get; set; }
        [JsonPropertyName("currency_id")] public string CurrencyId { get; set; }
        [JsonPropertyName("effective_date")] public string EffectiveDate { get; set; }
        [JsonPropertyName("notes")] public string Notes { get; set; }
    }
    public sealed class FinancialInformationTable { }
}
