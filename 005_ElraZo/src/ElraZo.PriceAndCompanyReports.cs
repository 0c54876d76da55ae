/*
 * Builds tabular reports about one symbol: each builder reads a Symbol from the report type's
 * settings, declares typed columns, asks the http client for data on that single symbol id and
 * turns the returned tables into report rows. A missing symbol gives a report with no columns.
 * Cancellation requested before the request, an empty response, a null first element or any
 * exception each give a report with columns but no rows, and exceptions are logged rather than
 * rethrown. Price statistics and trailing returns read different tables of the same price
 * statistics call, and the company and value class reports read different tables of one company
 * profile call.
 */
using ElraZo.Properties;
using ElraZo.RestApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace ElraZo;

public sealed partial class ElraZo : Vendor
{
    #region Alpha reports
    // Price Statistics
    private Report BuildReport_PriceStatistics(ReportRequestParameters x)
    {
        // The report is created first so that every early exit below can return it, even when it
        // is still empty.
        var report = new Report();

        // Only a Symbol stored under this settings key is used; if none is set, the method stops
        // before any column is added.
        var symbol = x.ReportType.Settings.GetValue<Symbol>(r.Symbol);
        if (symbol is null) return report;

        report.AddColumn(r.Share_Class_Id, ComparingType.String);
        report.AddColumn(r.As_Of_Date, ComparingType.String);
        report.AddColumn(r.Period, ComparingType.String);
        report.AddColumn(r.Close_Price, ComparingType.Double);
        report.AddColumn(r.High_Price, ComparingType.Double);
        report.AddColumn(r.Low_Price, ComparingType.Double);
        report.AddColumn(r.Average_Volume, ComparingType.Double);
        report.AddColumn(r.Total_Volume, ComparingType.Double);
        report.AddColumn(r.Moving_Average_Price, ComparingType.Double);
        report.AddColumn(r.Price_Change, ComparingType.Double);
        report.AddColumn(r.Percent_Change, ComparingType.Double);
        report.AddColumn(r.Standard_Deviation, ComparingType.Double);
        report.AddColumn(r.Percentage_Below_High_Price, ComparingType.Double);
        report.AddColumn(r.Close_Price_To_Moving_Average, ComparingType.Double);

        // Cancellation is checked only here, before the request; after this point it depends on
        // the token passed into the call.
        if (x.CancellationToken.IsCancellationRequested) return report;

        try
        {
            // The id is wrapped in a one-element array, so at most one symbol's data is expected
            // back.
            var res = http.GetPriceStatistics([symbol.Id], x.CancellationToken);

            if (!res.Any())
                return report;

            // Any() alone does not rule out a null first element, so that case is checked
            // separately.
            var items = res.FirstOrDefault();

            if (items is null)
                return report;

            // Only the first result of the first response is used; any further results are ignored
            // in this report.
            var result = items.Results.FirstOrDefault();

            if (result is null)
                return report;

            // Each entry in the PriceStatistics table becomes one row. If that table or its Values
            // is null, the exception is caught below and the report keeps its columns with no
            // rows.
            report.Rows.AddRange(result.Tables.PriceStatistics.Values.Select(_ => _.ToReportRow()));
        }
        catch (Exception ex)
        {
            // Logging and returning the partly built report keeps a failed request from stopping
            // whoever asked for the report.
            Core.Instance.Loggers.Log(ex);
            return report;
        }

        return report;
    }

    // Trailing Returns
    private Report BuildReport_TrailingReturns(ReportRequestParameters x)
    {
        // Follows the same steps as the price statistics builder, but with a smaller column set.
        var report = new Report();

        var symbol = x.ReportType.Settings.GetValue<Symbol>(r.Symbol);
        if (symbol is null) return report;

        report.AddColumn(r.Share_Class_Id, ComparingType.String);
        report.AddColumn(r.As_Of_Date, ComparingType.String);
        report.AddColumn(r.Period, ComparingType.String);
        report.AddColumn(r.Total_Return, ComparingType.Double);

        if (x.CancellationToken.IsCancellationRequested) return report;

        try
        {
            // This is the same request as the price statistics report; only the table read from
            // the result differs.
            var res = http.GetPriceStatistics([symbol.Id], x.CancellationToken);

            if (!res.Any())
                return report;

            var items = res.FirstOrDefault();

            if (items is null)
                return report;

            var result = items.Results.FirstOrDefault();

            if (result is null)
                return report;

            // Rows come from the TrailingReturns table, so this table and the four columns above
            // must describe the same data.
            report.Rows.AddRange(result.Tables.TrailingReturns.Values.Select(_ => _.ToReportRow()));
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            return report;
        }

        return report;
    }
    #endregion

    #region Beta reports
    /// <summary>
    /// Unlike the price statistics builders, this one keeps every result of the first response, not
    /// just the first.
    /// </summary>
    private Report BuildReport_Dividends(ReportRequestParameters x)
    {
        var report = new Report();

        var symbol = x.ReportType.Settings.GetValue<Symbol>(r.Symbol);
        if (symbol is null) return report;

        report.AddColumn(r.Date, ComparingType.String);
        report.AddColumn(r.Type, ComparingType.String);
        report.AddColumn(r.Share_Class_Id, ComparingType.String);
        report.AddColumn(r.Ex_Date, ComparingType.String);
        report.AddColumn(r.Payment_Date, ComparingType.String);
        report.AddColumn(r.Cash_Amount, ComparingType.Double);
        report.AddColumn(r.Currency, ComparingType.String);
        report.AddColumn(r.Declaration_Date, ComparingType.String);
        // Frequency is the only numeric column besides Cash_Amount; the dates here are declared
        // with the String comparing type.
        report.AddColumn(r.Frequency, ComparingType.Int);
        report.AddColumn(r.Record_Date, ComparingType.String);
        report.AddColumn(r.Split_Adjustment, ComparingType.String);

        if (x.CancellationToken.IsCancellationRequested) return report;

        try
        {
            // Requests all dividend corporate actions for the symbol; only the first element of
            // the response is read below.
            var resGetDividends = http.GetCorporateActionDividendsAll([symbol.Id], x.CancellationToken);

            if (!resGetDividends.Any())
                return report;

            var result = resGetDividends.FirstOrDefault();

            if (result is null)
                return report;

            // Results whose Tables is null are skipped, and each remaining result may give several
            // rows. For example, two results with three and two dividends would add five rows.
            report.Rows.AddRange(result.Results
                                       .Where(_ => _.Tables is not null)
                                       .SelectMany(_ => _.ToReportRows()));
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            return report;
        }

        return report;
    }

    /// <summary>
    /// Builds the corporate calendar report with the same early exits as the dividends report, plus
    /// a check on the first result.
    /// </summary>
    private Report BuildReport_Calendar(ReportRequestParameters x)
    {
        var report = new Report();

        var symbol = x.ReportType.Settings.GetValue<Symbol>(r.Symbol);
        if (symbol is null) return report;

        report.AddColumn(r.Date, ComparingType.String);
        report.AddColumn(r.Type, ComparingType.String);
        report.AddColumn(r.Company_Id, ComparingType.String);
        report.AddColumn(r.Begin_Date, ComparingType.String);
        report.AddColumn(r.End_Date, ComparingType.String);
        report.AddColumn(r.Event_Id, ComparingType.Int);
        report.AddColumn(r.Event_Name, ComparingType.String);
        report.AddColumn(r.Timezone, ComparingType.String);
        report.AddColumn(r.Fiscal_Year, ComparingType.Int);
        report.AddColumn(r.Event_Status, ComparingType.String);
        report.AddColumn(r.Estimated_Flag, ComparingType.String);

        if (x.CancellationToken.IsCancellationRequested) return report;

        try
        {
            // Requests all corporate calendar entries for the symbol; as with dividends, only the
            // first element is read.
            var resGetCalendar = http.GetCorporateCalendarsAll([symbol.Id], x.CancellationToken);

            if (!resGetCalendar.Any())
                return report;

            var result = resGetCalendar.FirstOrDefault();

            if (result is null)
                return report;

            // An empty Results list, or a null first entry, ends with a report that has columns
            // but no rows.
            if (result.Results.FirstOrDefault() is null)
                return report;

            // Every result with Tables set contributes all of its rows, so one response can fill
            // the report with events from several results.
            report.Rows.AddRange(result.Results
                                       .Where(_ => _.Tables is not null)
                                       .SelectMany(_ => _.ToReportRows()));
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            return report;
        }

        return report;
    }

    /// <summary>
    /// Shares its request with the value classes report but reads the CompanyProfile table of each
    /// result.
    /// </summary>
    private Report BuildReport_Company(ReportRequestParameters x)
    {
        var report = new Report();

        var symbol = x.ReportType.Settings.GetValue<Symbol>(r.Symbol);
        if (symbol is null) return report;

        report.AddColumn(r.Company_Id, ComparingType.String);
        report.AddColumn(r.Employees, ComparingType.Int);
        report.AddColumn(r.Name, ComparingType.String);
        report.AddColumn(r.Exchange_Name, ComparingType.String);
        report.AddColumn(r.Country_Id, ComparingType.String);
        report.AddColumn(r.Address, ComparingType.String);
        report.AddColumn(r.City, ComparingType.String);
        report.AddColumn(r.Postal_Code, ComparingType.String);
        report.AddColumn(r.Phone, ComparingType.String);
        report.AddColumn(r.Fax, ComparingType.String);
        report.AddColumn(r.Homepage, ComparingType.String);
        report.AddColumn(r.Short_Description, ComparingType.String);
        report.AddColumn(r.Fiscal_Year_End, ComparingType.Int);
        report.AddColumn(r.Company_Timezone, ComparingType.String);

        if (x.CancellationToken.IsCancellationRequested) return report;

        try
        {
            // Fetches the company profile for the single symbol id; the response's first element
            // is the only one read.
            var resGetCompanyProfile = http.GetCompanyProfile([symbol.Id], x.CancellationToken);

            if (!resGetCompanyProfile.Any())
                return report;

            var result = resGetCompanyProfile.FirstOrDefault();

            if (result is null)
                return report;

            // Each result gives at most one row: results without a CompanyProfile are dropped, and
            // the null-forgiving operator only tells the compiler that the filter has already
            // removed nulls.
            report.Rows.AddRange(result.Results
                                       .Select(_ => _.Tables.CompanyProfile)
                                       .Where(_ => _ is not null)
                                       .Select(_ => _!.ToReportRow()));
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            return report;
        }

        return report;
    }

    /// <summary>
    /// Reads the AssetClassification table from the same company profile request that the company
    /// report uses.
    /// </summary>
    private Report BuildReport_ValueClasses(ReportRequestParameters x)
    {
        var report = new Report();

        var symbol = x.ReportType.Settings.GetValue<Symbol>(r.Symbol);
        if (symbol is null) return report;

        report.AddColumn(r.Company_Id, ComparingType.String);
        report.AddColumn(r.Sector_Code, ComparingType.Int);
        report.AddColumn(r.Financial_Health_Grade, ComparingType.String);
        report.AddColumn(r.Growth_Grade, ComparingType.String);
        report.AddColumn(r.Industry_Code, ComparingType.Int);
        report.AddColumn(r.Growth_Score, ComparingType.Double);
        report.AddColumn(r.Industry_Group_Code, ComparingType.Int);
        report.AddColumn(r.Economy_Sphere_Code, ComparingType.Int);
        report.AddColumn(r.Naics, ComparingType.Int);
        report.AddColumn(r.Sic, ComparingType.Int);
        report.AddColumn(r.Size_Score, ComparingType.Double);
        report.AddColumn(r.Stock_Type, ComparingType.Int);
        report.AddColumn(r.Profitability_Grade, ComparingType.String);
        report.AddColumn(r.Style_Box, ComparingType.String);
        report.AddColumn(r.Nace, ComparingType.Int);
        report.AddColumn(r.Style_Score, ComparingType.Double);
        report.AddColumn(r.Cannaics, ComparingType.Int);
        report.AddColumn(r.Sector_Name, ComparingType.String);
        report.AddColumn(r.Super_Sector_Code, ComparingType.Int);
        report.AddColumn(r.Industry_Template_Code, ComparingType.String);
        report.AddColumn(r.Value_Score, ComparingType.Double);
        report.AddColumn(r.Momentum_Score, ComparingType.Double);

        if (x.CancellationToken.IsCancellationRequested) return report;

        try
        {
            // This is the same call as in the company report, so a failure here hits both reports
            // the same way.
            var resGetCompanyProfile = http.GetCompanyProfile([symbol.Id], x.CancellationToken);

            if (!resGetCompanyProfile.Any())
                return report;

            var result = resGetCompanyProfile.FirstOrDefault();

            if (result is null)
                return report;

            // Results with no AssetClassification are skipped, so the row count equals the number
            // of results that carry this table.
            report.Rows.AddRange(result.Results
                                       .Select(_ => _.Tables.AssetClassification)
                                       .Where(_ => _ is not null)
                                       .Select(_ => _!.ToReportRow()));
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
            return report;
        }

        return report;
    }
    #endregion
}
