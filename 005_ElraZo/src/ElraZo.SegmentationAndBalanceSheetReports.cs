/*
 * Builds two fundamentals reports, segmentation and balance sheet, for the Symbol stored in the
 * report type's settings. Each method defines a fixed set of columns, fetches financial
 * information for that one symbol through the REST client, and turns the nested result tables into
 * rows with ToReportRow. Every early exit returns the same Report object, so a missing symbol
 * gives a report with no columns, while cancellation, empty data or a caught exception gives
 * columns with no rows. Any exception from the fetch or the row flattening is logged and swallowed
 * instead of reaching the caller.
 */
using System;
using System.Linq;
using System.Net.Http;
using ElraZo.RestApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace ElraZo;

public sealed partial class ElraZo : Vendor
{
    private Report GenerateSegmentationReport(ReportRequestParameters x)
    {
        var report = new Report();
        // A missing symbol setting returns before any column is added, so the caller gets a report
        // with no columns at all.
        var symbol = x.ReportType.Settings.GetValue<Symbol>(a.r.낭난());
        if (symbol == null)
            return report;
        // String columns compare their values as text, and the Number columns below compare
        // numerically when the report is sorted.
        report.AddColumn(a.r.낭냨(), ComparingType.String);
        report.AddColumn(a.r.낭냱(), ComparingType.String);
        report.AddColumn(a.r.낭냠(), ComparingType.String);
        report.AddColumn(a.r.냶냯(), ComparingType.Number);
        report.AddColumn(a.r.냶냬(), ComparingType.Number);
        report.AddColumn(a.r.냶납(), ComparingType.Number);
        report.AddColumn(a.r.냶낷(), ComparingType.Number);
        // Cancellation is checked only once, after the columns exist and before the network call,
        // so a cancelled request still shows the column layout.
        if (x.CancellationToken.IsCancellationRequested)
            return report;
        try
        {
            // The request accepts several symbol ids, but only one is sent. The token is passed on
            // so the fetch itself can observe cancellation, and anything it throws lands in the
            // catch below.
            var financials = FundamentalsRequests.GetFinancialInformation(restClient, new[] { symbol.Id }, x.CancellationToken);
            // An empty sequence and a null first element both end with a report that has columns
            // but no rows; only the first element is ever read.
            if (!financials.Any())
                return report;
            var financial = financials.FirstOrDefault();
            if (financial == null)
                return report;
            // Results whose Segmentation table is null are skipped, and each remaining table
            // contributes only its values, with keys discarded. For example, two results, one with
            // a null table and one with three entries, produce three rows.
            report.Rows.AddRange(financial.Results
                .Select(result => result.Tables.Segmentation)
                .Where(segmentations => segmentations != null)
                .SelectMany(segmentations => segmentations.Values)
                .Select(segmentation => segmentation.ToReportRow()));
        }
        catch (Exception exception)
        {
            // The error is logged and the report is returned with its columns, so the caller sees
            // an empty table rather than an exception.
            Core.Instance.Loggers.Log(exception);
            return report;
        }
        return report;
    }
    
    private Report GenerateBalanceSheetReport(ReportRequestParameters x)
    {
        var report = new Report();
        // The setting is read the same way as in the segmentation report, and the method has the
        // same no-column result when it is absent.
        var symbol = x.ReportType.Settings.GetValue<Symbol>(a.r.낭난());
        if (symbol == null)
            return report;
        // The first four columns are text and the rest are numeric, so only the leading columns
        // sort as strings.
        report.AddColumn(a.r.냶냂(), ComparingType.String);
        report.AddColumn(a.r.넌낰(), ComparingType.String);
        report.AddColumn(a.r.넌낣(), ComparingType.String);
        report.AddColumn(a.r.넌냯(), ComparingType.String);
        report.AddColumn(a.r.냶낤(), ComparingType.Number);
        report.AddColumn(a.r.냶냭(), ComparingType.Number);
        report.AddColumn(a.r.냶너(), ComparingType.Number);
        report.AddColumn(a.r.냶난(), ComparingType.Number);
        report.AddColumn(a.r.냶냣(), ComparingType.Number);
        report.AddColumn(a.r.냶넎(), ComparingType.Number);
        report.AddColumn(a.r.냶냤(), ComparingType.Number);
        report.AddColumn(a.r.냶냡(), ComparingType.Number);
        report.AddColumn(a.r.냶낙(), ComparingType.Number);
        report.AddColumn(a.r.냶낗(), ComparingType.Number);
        report.AddColumn(a.r.냶냕(), ComparingType.Number);
        report.AddColumn(a.r.냶냀(), ComparingType.Number);
        report.AddColumn(a.r.냶냞(), ComparingType.Number);
        report.AddColumn(a.r.냶냼(), ComparingType.Number);
        report.AddColumn(a.r.냶넄(), ComparingType.Number);
        report.AddColumn(a.r.냶냮(), ComparingType.Number);
        report.AddColumn(a.r.냶냴(), ComparingType.Number);
        report.AddColumn(a.r.냶냖(), ComparingType.Number);
        report.AddColumn(a.r.냶냄(), ComparingType.Number);
        report.AddColumn(a.r.냶냋(), ComparingType.Number);
        report.AddColumn(a.r.냶낟(), ComparingType.Number);
        report.AddColumn(a.r.냶냆(), ComparingType.Number);
        report.AddColumn(a.r.냶냘(), ComparingType.Number);
        report.AddColumn(a.r.냶날(), ComparingType.Number);
        report.AddColumn(a.r.냶남(), ComparingType.Number);
        report.AddColumn(a.r.냶낺(), ComparingType.Number);
        report.AddColumn(a.r.냶낚(), ComparingType.Number);
        report.AddColumn(a.r.냶냸(), ComparingType.Number);
        report.AddColumn(a.r.냶낸(), ComparingType.Number);
        report.AddColumn(a.r.냶낦(), ComparingType.Number);
        report.AddColumn(a.r.냶낽(), ComparingType.Number);
        report.AddColumn(a.r.냶냵(), ComparingType.Number);
        report.AddColumn(a.r.냶냚(), ComparingType.Number);
        report.AddColumn(a.r.냶냇(), ComparingType.Number);
        report.AddColumn(a.r.냶넁(), ComparingType.Number);
        report.AddColumn(a.r.냶넏(), ComparingType.Number);
        report.AddColumn(a.r.냶냧(), ComparingType.Number);
        report.AddColumn(a.r.냶냪(), ComparingType.Number);
        report.AddColumn(a.r.냶냟(), ComparingType.Number);
        report.AddColumn(a.r.냶넑(), ComparingType.Number);
        report.AddColumn(a.r.냶낵(), ComparingType.Number);
        report.AddColumn(a.r.냶났(), ComparingType.Number);
        report.AddColumn(a.r.냶낡(), ComparingType.Number);
        report.AddColumn(a.r.냶낲(), ComparingType.Number);
        report.AddColumn(a.r.냶낕(), ComparingType.Number);
        report.AddColumn(a.r.냶낢(), ComparingType.Number);
        report.AddColumn(a.r.냶낶(), ComparingType.Number);
        report.AddColumn(a.r.냶낾(), ComparingType.Number);
        report.AddColumn(a.r.냶낓(), ComparingType.Number);
        report.AddColumn(a.r.냶낻(), ComparingType.Number);
        report.AddColumn(a.r.냶냐(), ComparingType.Number);
        report.AddColumn(a.r.냶냝(), ComparingType.Number);
        report.AddColumn(a.r.냶냜(), ComparingType.Number);
        report.AddColumn(a.r.냶냻(), ComparingType.Number);
        report.AddColumn(a.r.냶냁(), ComparingType.Number);
        report.AddColumn(a.r.냶냱(), ComparingType.Number);
        report.AddColumn(a.r.냶냠(), ComparingType.Number);
        report.AddColumn(a.r.냶낔(), ComparingType.Number);
        report.AddColumn(a.r.냶냩(), ComparingType.Number);
        report.AddColumn(a.r.냶냗(), ComparingType.Number);
        report.AddColumn(a.r.냶냿(), ComparingType.Number);
        report.AddColumn(a.r.냶낫(), ComparingType.Number);
        report.AddColumn(a.r.냶넊(), ComparingType.Number);
        report.AddColumn(a.r.냶냃(), ComparingType.Number);
        report.AddColumn(a.r.냶냒(), ComparingType.Number);
        report.AddColumn(a.r.냶넇(), ComparingType.Number);
        report.AddColumn(a.r.냶냾(), ComparingType.Number);
        report.AddColumn(a.r.냶낖(), ComparingType.Number);
        report.AddColumn(a.r.냶넃(), ComparingType.Number);
        // As in the segmentation report, this is the only cancellation check, and it comes before
        // the network call.
        if (x.CancellationToken.IsCancellationRequested)
            return report;
        try
        {
            // This is the same single-symbol fetch as the segmentation report, and only the first
            // returned element is used.
            var financials = FundamentalsRequests.GetFinancialInformation(restClient, new[] { symbol.Id }, x.CancellationToken);
            if (!financials.Any())
                return report;
            var financial = financials.FirstOrDefault();
            if (financial == null)
                return report;
            // Each result is followed through its restated statements to its BalanceSheet, and a
            // null at either level skips that result. The BalanceSheet is a collection of
            // per-period dictionaries whose values are flattened into rows. For example, one
            // result whose BalanceSheet holds two dictionaries with four and two entries yields
            // six rows.
            report.Rows.AddRange(financial.Results
                .Select(result => result.Tables.FinancialStatementsRestate)
                .Where(restate => restate != null)
                .Select(restate => restate.BalanceSheet)
                .Where(balanceSheets => balanceSheets != null)
                .SelectMany(balanceSheets => balanceSheets)
                .SelectMany(balanceSheetsByPeriod => balanceSheetsByPeriod.Values)
                .Select(balanceSheet => balanceSheet.ToReportRow()));
        }
        catch (Exception exception)
        {
            // Failures anywhere in the fetch or the flattening are logged and the report is
            // returned with its columns intact.
            Core.Instance.Loggers.Log(exception);
            return report;
        }
        return report;
    }
}
