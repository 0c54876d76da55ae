/*
 * Builds four fundamentals reports, all by the same steps: read the Symbol setting, return an
 * empty report if none is chosen, add the columns, return if cancellation was already requested,
 * then call a static method of 낤냟 with restClient, a one-element array holding the symbol's Id,
 * and the token. Only the first element of that reply is read, and each of its results adds rows
 * through ToReportRow. The valuation-ratio and alpha-beta reports share the call 냶, whose results
 * carry RatioTable. The mergers and stock-split reports share 냎, whose results carry
 * CorporateActionInformationTable. Any exception is logged, and the report built so far is
 * returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using a;

// ReSharper disable once CheckNamespace
namespace ElraZo
{
	// ReSharper disable once UnusedType.Global
	// ReSharper disable once InconsistentNaming
	public sealed partial class ElraZo : Vendor
	{
		/// <summary>
		/// Gives one row per result that has a ValuationRatios table, under columns that are added
		/// without a ComparingType.
		/// </summary>
		private Report GetValuationRatiosReport(ReportRequestParameters parameters) // valuation ratios // https://documentation.norbefen.com/brokerage-api/fundamentals/valuation-ratios
		{
			var report = new Report();
			// With no symbol chosen, the report comes back with neither columns nor rows. Every
			// later exit keeps the columns.
			var symbol = parameters.ReportType.Settings.GetValue<Symbol>(r.낭난());

			if (symbol == null)
				return report;

			// These seventy-nine columns are added before the cancellation check and the request,
			// so a cancelled, empty or failed request still returns the full header.
			report.AddColumn(r.넌낚());
			report.AddColumn(r.넌냎());
			report.AddColumn(r.넌냚());
			report.AddColumn(r.넌냇());
			report.AddColumn(r.넌넁());
			report.AddColumn(r.넌넏());
			report.AddColumn(r.넌냧());
			report.AddColumn(r.넌냪());
			report.AddColumn(r.넌냟());
			report.AddColumn(r.넌넑());
			report.AddColumn(r.넌낵());
			report.AddColumn(r.넌났());
			report.AddColumn(r.넌낡());
			report.AddColumn(r.넌낲());
			report.AddColumn(r.넌낕());
			report.AddColumn(r.넌낢());
			report.AddColumn(r.넌낶());
			report.AddColumn(r.넌낾());
			report.AddColumn(r.넌낓());
			report.AddColumn(r.넌낻());
			report.AddColumn(r.넌냐());
			report.AddColumn(r.넌냝());
			report.AddColumn(r.넌냜());
			report.AddColumn(r.넌냻());
			report.AddColumn(r.넌냁());
			report.AddColumn(r.넌냱());
			report.AddColumn(r.넌냠());
			report.AddColumn(r.넌낔());
			report.AddColumn(r.넌냩());
			report.AddColumn(r.넌냗());
			report.AddColumn(r.넌냿());
			report.AddColumn(r.넌낫());
			report.AddColumn(r.넌넊());
			report.AddColumn(r.넌냃());
			report.AddColumn(r.넌냒());
			report.AddColumn(r.넌넇());
			report.AddColumn(r.넌냾());
			report.AddColumn(r.넌낖());
			report.AddColumn(r.넌넃());
			report.AddColumn(r.넌냔());
			report.AddColumn(r.넌냦());
			report.AddColumn(r.넌냳());
			report.AddColumn(r.넌넋());
			report.AddColumn(r.넌냍());
			report.AddColumn(r.넌냉());
			report.AddColumn(r.넌냰());
			report.AddColumn(r.넌넆());
			report.AddColumn(r.넌냨());
			report.AddColumn(r.넌냺());
			report.AddColumn(r.넌낳());
			report.AddColumn(r.넌냈());
			report.AddColumn(r.넌낛());
			report.AddColumn(r.넌냫());
			report.AddColumn(r.넌넀());
			report.AddColumn(r.넌냹());
			report.AddColumn(r.넌넉());
			report.AddColumn(r.넌낥());
			report.AddColumn(r.넌낼());
			report.AddColumn(r.넌냥());
			report.AddColumn(r.넌냽());
			report.AddColumn(r.넌낝());
			report.AddColumn(r.넌낹());
			report.AddColumn(r.넌내());
			report.AddColumn(r.넌낯());
			report.AddColumn(r.넌낪());
			report.AddColumn(r.넌낱());
			report.AddColumn(r.넌냓());
			report.AddColumn(r.넌냷());
			report.AddColumn(r.넌냌());
			report.AddColumn(r.넌냊());
			report.AddColumn(r.넌냛());
			report.AddColumn(r.넌낧());
			report.AddColumn(r.넌냲());
			report.AddColumn(r.넌넂());
			report.AddColumn(r.넌냏());
			report.AddColumn(r.넌널());
			report.AddColumn(r.넌냢());
			report.AddColumn(r.넌냙());
			report.AddColumn(r.넌넅());

			// Cancellation is checked only once, here, before the request. After this point the
			// token is only handed to the call.
			if (parameters.CancellationToken.IsCancellationRequested)
				return report;

			try
			{
				// The symbol's Id goes in a one-element array, so one symbol is asked for per
				// report.
				var fundamentalsReports =
					global::낤.낤냟.냶(restClient, new[] {symbol.Id}, parameters.CancellationToken);
				// An empty reply returns the header with no rows.
				if (!fundamentalsReports.Any())
					return report;

				// Only the first reply element is used; the results of any later elements are not
				// read.
				var fundamentalsReport = fundamentalsReports.FirstOrDefault();
				if (fundamentalsReport == null)
					return report;

				// Results whose ValuationRatios table is null are skipped. For example, three
				// results where the second has no such table give two rows, in result order.
				report.Rows.AddRange(
					fundamentalsReport.Results
						.Select<RestApi.FundamentalReportResults<RestApi.Models.Fundamentals.RatioTable>,
							RestApi.Models.Fundamentals.ValuationRatios>(n => n.Tables.ValuationRatios)
						.Where<RestApi.Models.Fundamentals.ValuationRatios>(n => n != null)
						.Select<RestApi.Models.Fundamentals.ValuationRatios, ReportRow>(
							n => n.ToReportRow()));
			}
			catch (Exception exception)
			{
				// The exception goes to the platform log instead of the caller, who receives the
				// report with its columns.
				Core.Instance.Loggers.Log(exception);
				return report;
			}

			return report;
		}

		/// <summary>
		/// Uses the same call and reply shape as GetValuationRatiosReport but reads the AlphaBeta
		/// dictionary of each result.
		/// </summary>
		private Report GetAlphaBetaReport(ReportRequestParameters parameters) // alpha and beta
		{
			var report = new Report();
			var symbol = parameters.ReportType.Settings.GetValue<Symbol>(r.낭난());

			if (symbol == null)
				return report;

			report.AddColumn(r.넌낚());
			report.AddColumn(r.넌냎());
			report.AddColumn(r.넌낣());
			// Unlike the first three columns, the six numeric columns are given
			// ComparingType.Double, so they compare as numbers.
			report.AddColumn(r.넌냑(), ComparingType.Double);
			report.AddColumn(r.넌나(), ComparingType.Double);
			report.AddColumn(r.넌넍(), ComparingType.Double);
			report.AddColumn(r.넌냅(), ComparingType.Double);
			report.AddColumn(r.넌낞(), ComparingType.Double);
			report.AddColumn(r.넌낮(), ComparingType.Double);

			if (parameters.CancellationToken.IsCancellationRequested)
				return report;

			try
			{
				var fundamentalsReports =
					global::낤.낤냟.냶(restClient, new[] { symbol.Id }, parameters.CancellationToken);
				if (!fundamentalsReports.Any())
					return report;

				var fundamentalsReport = fundamentalsReports.FirstOrDefault();
				if (fundamentalsReport == null)
					return report;

				// Each result's AlphaBeta is a dictionary, and every value becomes a row while its
				// key is dropped. For example, one result with three entries and one with a null
				// dictionary give three rows.
				report.Rows.AddRange(
					fundamentalsReport.Results
						.Select<RestApi.FundamentalReportResults<RestApi.Models.Fundamentals.RatioTable>,
							Dictionary<string, RestApi.Models.Fundamentals.AlphaBeta>>(n => n.Tables.AlphaBeta)
						.Where<Dictionary<string, RestApi.Models.Fundamentals.AlphaBeta>>(n => n != null)
						.SelectMany<Dictionary<string, RestApi.Models.Fundamentals.AlphaBeta>,
							RestApi.Models.Fundamentals.AlphaBeta>(n => n.Values)
						.Select<RestApi.Models.Fundamentals.AlphaBeta, ReportRow>(n => n.ToReportRow()));
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception);
				return report;
			}

			return report;
		}

		/// <summary>
		/// Reads the MergersAndAcquisitions table of each corporate-action result, giving at most
		/// one row per result.
		/// </summary>
		private Report GetMergersAndAcquisitionsReport(ReportRequestParameters parameters) // corporate actions // https://documentation.norbefen.com/brokerage-api/fundamentals/corporate-actions
		{
			var report = new Report();
			var symbol = parameters.ReportType.Settings.GetValue<Symbol>(r.낭난());

			if (symbol == null)
				return report;

			report.AddColumn(r.냶낿());
			report.AddColumn(r.냶낒());
			// Only this third column is numeric; the others keep the default comparing type.
			report.AddColumn(r.낭냳(), ComparingType.Double);
			report.AddColumn(r.낭넋());
			report.AddColumn(r.냶낭());
			report.AddColumn(r.냶넌());

			if (parameters.CancellationToken.IsCancellationRequested)
				return report;

			try
			{
				// This is the same call GetStockSplitsReport makes, so each of the two reports
				// sends its own request.
				var fundamentalsReports =
					global::낤.낤냟.냎(restClient, new[] { symbol.Id }, parameters.CancellationToken);
				if (!fundamentalsReports.Any())
					return report;

				var fundamentalsReport = fundamentalsReports.FirstOrDefault();
				if (fundamentalsReport == null)
					return report;

				// Results without a merger table are filtered out rather than given an empty row.
				report.Rows.AddRange(
					fundamentalsReport.Results
						.Select<RestApi.FundamentalReportResults<RestApi.Models.Fundamentals.CorporateActionInformationTable>,
							RestApi.Models.Fundamentals.MergersAndAcquisitions>(n => n.Tables.MergersAndAcquisitions)
						.Where<RestApi.Models.Fundamentals.MergersAndAcquisitions>(n => n != null)
						.Select<RestApi.Models.Fundamentals.MergersAndAcquisitions, ReportRow>(
							n => n.ToReportRow()));
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception);
				return report;
			}

			return report;
		}

		/// <summary>
		/// Lists every stock split of every result, using the same corporate-action call as
		/// GetMergersAndAcquisitionsReport.
		/// </summary>
		private Report GetStockSplitsReport(ReportRequestParameters parameters) // stock splits // https://documentation.norbefen.com/brokerage-api/fundamentals/stock-split-information
		{
			var report = new Report();
			var symbol = parameters.ReportType.Settings.GetValue<Symbol>(r.낭난());

			if (symbol == null)
				return report;

			report.AddColumn(r.낭냁());
			report.AddColumn(r.낭냦());
			// The three numeric columns compare as Double, while the first two and the last keep
			// the default.
			report.AddColumn(r.냶냶(), ComparingType.Double);
			report.AddColumn(r.냶냎(), ComparingType.Double);
			report.AddColumn(r.냶낰(), ComparingType.Double);
			report.AddColumn(r.냶낣());

			if (parameters.CancellationToken.IsCancellationRequested)
				return report;

			try
			{
				var fundamentalsReports =
					global::낤.낤냟.냎(restClient, new[] { symbol.Id }, parameters.CancellationToken);
				if (!fundamentalsReports.Any())
					return report;

				var fundamentalsReport = fundamentalsReports.FirstOrDefault();
				if (fundamentalsReport == null)
					return report;

				// StockSplits is a dictionary per result, and each of its values becomes one row.
				// For example, results holding two and one splits give three rows, while null
				// dictionaries add none.
				report.Rows.AddRange(
					fundamentalsReport.Results
						.Select<RestApi.FundamentalReportResults<RestApi.Models.Fundamentals.CorporateActionInformationTable>,
							Dictionary<string, RestApi.Models.Fundamentals.StockSplit>>(n => n.Tables.StockSplits)
						.Where<Dictionary<string, RestApi.Models.Fundamentals.StockSplit>>(n => n != null)
						.SelectMany<Dictionary<string, RestApi.Models.Fundamentals.StockSplit>,
							RestApi.Models.Fundamentals.StockSplit>(n => n.Values)
						.Select<RestApi.Models.Fundamentals.StockSplit, ReportRow>(n => n.ToReportRow()));
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception);
				return report;
			}

			return report;
		}
	}
}
