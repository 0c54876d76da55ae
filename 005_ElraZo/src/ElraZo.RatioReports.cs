/*
 * Builds four fundamentals reports for the symbol chosen in a report's settings: a company profile
 * from the asset-classification table, and three ratio reports drawn from the ratios endpoint.
 * Every builder takes the same path. It reads the symbol, declares the columns, and stops early if
 * cancellation was already requested. It then makes one FundamentalsApi call with the shared
 * _httpClient and the request's token, and turns the first result's tables into rows through
 * ToReportRow. Failures inside the request are logged rather than thrown, so the caller gets the
 * report as it stands, with its columns but no rows from the request.
 */
using lib.@base.coreutils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Http.Json;
using System.Threading;
using ElraZo.RestApi;
using ElraZo.RestApi.Messages;
using ElraZo.RestApi.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using ElraZo.RestApi.Models.Fundamentals;
using ElraZo.RestApi.Models.Indices;
using ElraZo.RestApi.Models.MarketScanners;
using ElraZo.RestApi.Models.Markets;
using Progress = ElraZo.RestApi.Models.Progress;
using Strings = lib.tradingplatform.businesslayer.utils.Strings;
using ElraZo.Reports;
using TradingPlatform.BusinessLayer.Utils.Json;
using ElraZo.UI;
using ElraZo.UI.KeyValuePairControl;
using ElraZo.RestApi.Towbar;
using ElraZo.RestApi.Towbar.Arguments;

namespace ElraZo;

public sealed partial class ElraZo : Vendor
{
	/// <summary>
	/// Returns one row per result item that carries an asset-classification table. With no symbol
	/// the report has no columns at all; a cancelled or failed request leaves the columns in place
	/// with no rows.
	/// </summary>
	private Report CompanyProfile(ReportRequestParameters x)
	{
		var report = new Report();
		var symbol = x.ReportType.Settings.GetValue<Symbol>(ElraZoLib.Resources.SymbolKey);

		// Without a symbol there is nothing to request, so the report is returned before any
		// column is declared.
		if (symbol is null)
		{
			return report;
		}

		// AsOfDate is compared as a date here, while the three ratio reports compare it as text,
		// so sorting on that column behaves differently between them.
		report.AddColumn(ElraZoLib.Resources.Symbol, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.AsOfDate, ComparingType.DateTime);
		report.AddColumn(ElraZoLib.Resources.AssetClassType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.ClassCode, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.ClassCodeDescription, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IndustryCode, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IndustryCodeDescription, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IsPrimary, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.SectorCode, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.SectorCodeDescription, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IndustryGroupCode, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IndustryGroupCodeDescription, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.StockType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.StyleBox, ComparingType.Text);

		// The token is checked only once, before the request; after this point cancellation
		// depends on FundamentalsApi honouring the token passed into it.
		if (x.CancellationToken.IsCancellationRequested)
		{
			return report;
		}

		try
		{
			// symbol.Id is sent as a one-element array, so only the first result is used. The Any
			// check covers an empty sequence, and the null check below covers a null first
			// element.
			var results = FundamentalsApi.CompanyProfile(_httpClient, [symbol.Id], x.CancellationToken);

			if (!results.Any())
			{
				return report;
			}

			var result = results.FirstOrDefault();

			if (result is null)
			{
				return report;
			}

			// Inside these lambdas x is the result item, not the request parameters. Items whose
			// AssetClassification is null are dropped, so three items with one missing table give
			// two rows.
			report.Rows.AddRange(result.Results.Select(x => x.Tables.AssetClassification).Where(x => x is not null).Select(ToReportRow));
		}
		catch (Exception ex)
		{
			// Any exception raised in the try block, including one thrown while rows are built, is
			// logged and swallowed here instead of reaching the caller.
			Core.Instance.Loggers.Log(ex);

			return report;
		}

		return report;
	}

	/// <summary>
	/// Returns one row per value across all OperationRatios tables of the first ratios result. It
	/// uses exactly the same column set as OperationRatiosRestate.
	/// </summary>
	private Report OperationRatios(ReportRequestParameters x)
	{
		var report = new Report();
		var symbol = x.ReportType.Settings.GetValue<Symbol>(ElraZoLib.Resources.SymbolKey);

		if (symbol is null)
		{
			return report;
		}

		// The column list declares layout only. Rows built by ToReportRow are added below without
		// any check against it here.
		report.AddColumn(ElraZoLib.Resources.Symbol, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.AsOfDate, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.PeriodType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.ReportType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IsForecast, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.CurrentStockClassSize, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.QuarterlyExDividendDate, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.QuarterlyDividend, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.QuarterlyDividendYield, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.MonthlyDividend, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.MonthlyDividendYield, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.BookValuePerShare, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.EPSBasic, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.EPSDiluted, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AdjustmentFactor, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AnnualDilutedEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AverageBasicShares, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AverageDilutedShares, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ContinuingDilutedEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ContinuingBasicEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedAverageShares, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DividendPerShare, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedEPSOtherGainsLosses, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedNIAvailableToCommonStockholders, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedNIToCommonStockholders, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.InterestIncome, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.InterestExpense, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetInterestIncome, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetIncome, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetIncomeCommonStockholders, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetIncomeIncludingNoncontrollingInterests, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ReconciledCostOfRevenue, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ReconciledDepreciation, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.TotalAssets, ComparingType.Number);

		// A cancelled request still returns the columns declared above, so the report shows
		// headers with no rows.
		if (x.CancellationToken.IsCancellationRequested)
		{
			return report;
		}

		try
		{
			// OperationRatiosRestate and EarningRatios make this same Ratios call. Each builder
			// issues its own request and reads a different table from the response.
			var results = FundamentalsApi.Ratios(_httpClient, [symbol.Id], x.CancellationToken);

			if (!results.Any())
			{
				return report;
			}

			var result = results.FirstOrDefault();

			if (result is null)
			{
				return report;
			}

			// The table is flattened twice, because each table is a sequence of entries whose
			// Values each become a row. For example, one item whose table has two entries with
			// three values each yields six rows, and an item with a null table adds none.
			report.Rows.AddRange(result.Results.Select(x => x.Tables.OperationRatios).Where(x => x is not null).SelectMany(x => x.SelectMany(d => d.Values)).Select(ToReportRow));
		}
		catch (Exception ex)
		{
			// As in CompanyProfile, the error is logged and the report keeps whatever columns it
			// already declared.
			Core.Instance.Loggers.Log(ex);

			return report;
		}

		return report;
	}

	/// <summary>
	/// Matches OperationRatios in columns, guards and flattening. The only difference is that it
	/// reads the OperationRatiosRestate table from the response.
	/// </summary>
	private Report OperationRatiosRestate(ReportRequestParameters x)
	{
		var report = new Report();
		var symbol = x.ReportType.Settings.GetValue<Symbol>(ElraZoLib.Resources.SymbolKey);

		if (symbol is null)
		{
			return report;
		}

		report.AddColumn(ElraZoLib.Resources.Symbol, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.AsOfDate, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.PeriodType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.ReportType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IsForecast, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.CurrentStockClassSize, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.QuarterlyExDividendDate, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.QuarterlyDividend, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.QuarterlyDividendYield, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.MonthlyDividend, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.MonthlyDividendYield, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.BookValuePerShare, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.EPSBasic, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.EPSDiluted, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AdjustmentFactor, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AnnualDilutedEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AverageBasicShares, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.AverageDilutedShares, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ContinuingDilutedEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ContinuingBasicEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedAverageShares, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DividendPerShare, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedEPS, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedEPSOtherGainsLosses, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedNIAvailableToCommonStockholders, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.DilutedNIToCommonStockholders, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.InterestIncome, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.InterestExpense, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetInterestIncome, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetIncome, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetIncomeCommonStockholders, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.NetIncomeIncludingNoncontrollingInterests, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ReconciledCostOfRevenue, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.ReconciledDepreciation, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.TotalAssets, ComparingType.Number);

		// The same single pre-request cancellation check applies here; a later cancellation is
		// left to the token passed to Ratios.
		if (x.CancellationToken.IsCancellationRequested)
		{
			return report;
		}

		try
		{
			var results = FundamentalsApi.Ratios(_httpClient, [symbol.Id], x.CancellationToken);

			if (!results.Any())
			{
				return report;
			}

			var result = results.FirstOrDefault();

			if (result is null)
			{
				return report;
			}

			// This uses the same two-level flattening as OperationRatios, over the restate table.
			// One item with entries of two and four values gives six rows.
			report.Rows.AddRange(result.Results.Select(x => x.Tables.OperationRatiosRestate).Where(x => x is not null).SelectMany(x => x.SelectMany(d => d.Values)).Select(ToReportRow));
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex);

			return report;
		}

		return report;
	}

	/// <summary>
	/// Builds a shorter earnings report from the ratios response, with five descriptive columns
	/// followed by five numeric ones.
	/// </summary>
	private Report EarningRatios(ReportRequestParameters x)
	{
		var report = new Report();
		var symbol = x.ReportType.Settings.GetValue<Symbol>(ElraZoLib.Resources.SymbolKey);

		if (symbol is null)
		{
			return report;
		}

		report.AddColumn(ElraZoLib.Resources.Symbol, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.AsOfDate, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.PeriodType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.ReportType, ComparingType.Text);
		report.AddColumn(ElraZoLib.Resources.IsForecast, ComparingType.Text);
		// Only these five numeric columns follow the shared descriptive ones, unlike the larger
		// set used by the two operation-ratio reports.
		report.AddColumn(ElraZoLib.Resources.EPSActual, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.EPSDilluted, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.EPSForecast, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.PERatio, ComparingType.Number);
		report.AddColumn(ElraZoLib.Resources.SharesOutstanding, ComparingType.Number);

		if (x.CancellationToken.IsCancellationRequested)
		{
			return report;
		}

		try
		{
			// A separate Ratios request is made even when another ratio report for the same symbol
			// has just fetched the same response.
			var results = FundamentalsApi.Ratios(_httpClient, [symbol.Id], x.CancellationToken);

			if (!results.Any())
			{
				return report;
			}

			var result = results.FirstOrDefault();

			if (result is null)
			{
				return report;
			}

			// The EarningRatiosRestate table is flattened only once, since each table's Values
			// become rows directly. A table with four values gives four rows, and a null table is
			// skipped.
			report.Rows.AddRange(result.Results.Select(x => x.Tables.EarningRatiosRestate).Where(x => x is not null).SelectMany(x => x.Values).Select(ToReportRow));
		}
		catch (Exception ex)
		{
			// Failures are logged and swallowed exactly as in the other builders, leaving the
			// report with its columns and no rows from this request.
			Core.Instance.Loggers.Log(ex);

			return report;
		}

		return report;
	}
}
