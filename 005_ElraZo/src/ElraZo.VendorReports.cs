/*
 * Answers the platform's account and report requests by calling the REST client and turning each
 * response into report rows made of cells. RequestAccounts pushes each fetched account to the
 * platform as an account update. CreateReport switches on the concrete report type, fetches its
 * data, keeps the raw response where the report has a slot for it, and maps each record to a row
 * whose cell order sets the column order. GetReportParameters supplies the single mandatory
 * security-id parameter, seeded from a fixed search and refilled by a search on what the user
 * types.
 */
#nullable disable
namespace ElraZo;

using System;
using System.Collections.Generic;
using System.Linq;
using global::ElraZo.Enums;

using global::ElraZo.Helper;
using global::ElraZo.RestApi.Models.Fundamentals;

using global::ElraZo.ViewModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;


using PositionSide = TradingPlatform.BusinessLayer.PositionSide;

/// <summary>
/// Represent Vendor for RestApi.
/// </summary>
public sealed partial class ElraZo : Vendor
{

	public override void RequestAccounts()
	{
		var accounts = this.RestApiClient.GetAccounts();
		// A null account list ends the request at once, so no account updates are raised at all.
		if (accounts == null) return;
		foreach (var account in accounts)
		{
			// Each account is parsed and sent as its own Account update, so a list of three
			// accounts raises three updates in list order.
			this.ProcessUpdate(UpdateType.Account, null, this.ParseAccount(account));
		}
	}

	/// <summary>
	/// The switch has no default branch, so a report type not matched below is returned untouched,
	/// with no rows or files set.
	/// </summary>
	public override void CreateReport(IVendorReport report)
	{
		switch (report)
		{
			case OrdersReport orders:
				{
					// The resolved accounts are used twice: first to fetch the orders, then to
					// build the report's files, one per account.
					var accounts = this.GetRelatedAccounts(orders.Account);
					var result = this.GetOrders(accounts);
					// Because of the null-conditional operator, a null orders result skips the
					// whole chain including ToList, so rows becomes null rather than empty;
					// otherwise each order gives one row of cells in the column order listed.
					var rows = result?.Orders.Select(x => new ReportRow()
					{
						Cells = new List<ReportCell>()
						{
							new (x.Id),
							new (x.Type),
							new (x.Symbol),
							new (x.Side),
							new (x.Quantity),
							new (x.Status),
							new (x.Duration),
							new (x.Price),
							new (x.AvgFillPrice),
							new (x.ExecQuantity),
							new (x.LastFillPrice),
							new (x.LastFillQuantity),
							new (x.RemainingQuantity),
							new (x.CreateDate),
							new (x.TransactionDate),
							new (x.Class),
							new (x.OptionSymbol),
							new (x.StopPrice),
							new (x.Description),
							new (x.Tag),
							new (x.NumLegs),
							new (x.Strategy),
						},
					}).ToList();

					// This runs on the built list before it is stored, so whatever it changes is
					// what the report shows.
					OrdersReport.ModifyIdColumn(rows);
					orders.Rows = rows;
					// Files are built only when an orders result came back, with one file per
					// related account in the same order as the accounts list.
					orders.Files = result != null ? accounts.Select(this.GetFile).ToList() : null;
					break;
				}
			case ClosedPositionsReport closedPositions:
				{
					// Files must be fetched first because the rows are derived from them: every
					// file's closed positions are flattened into one list, so rows from all files
					// are concatenated in file order, and null files give null rows.
					closedPositions.Files = this.GetGainLossFiles(closedPositions.Account);
					closedPositions.Rows = closedPositions.Files
						?.SelectMany(x => x.GainLossRecords.ClosedPositions.Select(y => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (y.CloseDate),
								new (y.Cost),
								new (y.GainLoss),
								new (y.GainLossPercent),
								new (y.OpenDate),
								new (y.Proceeds),
								new (y.Quantity),
								new (y.Symbol),
								new (y.Term),
							},
						}))
						.ToList();
					break;
				}
			case UserPreferencesReport userPreferences:
				{
					// Two separate client calls fill the report's profile and preferences; this
					// report gets no rows.
					userPreferences.Profile = this.RestApiClient.GetUserProfile();
					userPreferences.Preferences = this.RestApiClient.GetUserPreferences();
					break;
				}
			case PriceStatisticsReport priceStatistics:
				{
					// The raw response is kept beside the rows; a null response leaves Rows null,
					// and each price statistic gives one row.
					priceStatistics.Response = this.RestApiClient.GetPricingStatistics(priceStatistics.SecIds);
					priceStatistics.Rows = priceStatistics.Response
						?.PriceStatistics.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.ShareClassId),
								new (x.AsOfDate),
								new (x.Period),
								new (x.ClosePriceToMovingAverage),
								new (x.MovingAveragePrice),
								new (x.AverageVolume),
								new (x.HighPrice),
								new (x.LowPrice),
								new (x.PercentageBelowHighPrice),
								new (x.TotalVolume),
								new (x.Best3MonthTotalReturn),
								new (x.StandardDeviation),
								new (x.Worst3MonthTotalReturn),
								new (x.ArithmeticMean),
							},
						}).ToList();
					break;
				}
			case TrailingReturnsReport trailingReturns:
				{

					// Same pattern as the price statistics: the response is stored and each
					// trailing return becomes a four-cell row.
					trailingReturns.Response = this.RestApiClient.GetTrailingReturns(trailingReturns.SecIds);
					trailingReturns.Rows = trailingReturns.Response
						?.TrailingReturns.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.ShareClassId),
								new (x.AsOfDate),
								new (x.Period),
								new (x.TotalReturn),
							},
						}).ToList();
					break;
				}
			case DividendsReport dividends:
				{
					// No response is stored here. Records whose cash dividends table is null are
					// skipped and the rest are flattened into one row per dividend. There is no
					// ToList, so the client call runs now but the filtering and projection run
					// each time Rows is enumerated.
					dividends.Rows = this.RestApiClient
						.GetDividends(dividends.SecIds)?
						.Where(x => x.Tables.CashDividends != null)
						.SelectMany(x => x.Tables.CashDividends.Select(y => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (y.SecurityId),
								new (y.CompanyId),
								new (y.ActualDeclarationDate),
								new (y.AnnounceDate),
								new (y.EstimatedDeclarationDate),
								new (y.EstimatedExDividendDate),
								new (y.ExDividendDate),
								new (y.ICESymbol),
								new (y.PaymentDate),
								new (y.PaymentStatus),
								new (y.Symbol),
								new (y.TotalDividendPerShare),
							},
						}));
					break;
				}
			case CorporateCalendarsReport calendars:
				{
					// Works like the dividends branch: records without a corporate calendars table
					// are dropped and each calendar event becomes a row, again as a deferred
					// sequence.
					calendars.Rows = this.RestApiClient.GetCorporateCalendars(calendars.SecIds)?
						.Where(x => x.Tables.CorporateCalendars != null)
						.SelectMany(x => x.Tables.CorporateCalendars.Select(y => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (y.SecurityId),
								new (y.CompanyId),
								new (y.EventDate),
								new (y.EventName),
								new (y.EventDescription),
								new (y.EventType),
								new (y.FromFiscalYear),
								new (y.FromFiscalQuarter),
								new (y.ToFiscalYear),
								new (y.ToFiscalQuarter),
							},
						}));
					break;
				}
			case FinancialHealthGradesReport financialHealthGrades:
				{
					// Response keeps one entry per returned record, including nulls where a record
					// lacks the grades table, while the rows drop those nulls; for example three
					// records with one missing table give a Response of three entries and two
					// rows.
					var grades = this.RestApiClient.GetFinancialHealthGrades(financialHealthGrades.SecIds);
					financialHealthGrades.Response = grades?.Select(x => x.Tables.FinancialHealthGrades).ToList();
					financialHealthGrades.Rows = financialHealthGrades.Response
						?.Where(x => x != null)
						.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.SecurityId),
								new (x.CompanyId),
								new (x.FinancialHealthGrade),
							},
						});
					break;
				}
			case AssetClassificationReport assetClassification:
				{
					// The company profile call serves three reports, this one, the company profile
					// report and the historical classification report, each taking a different
					// table from it and each making its own call.
					var profiles = this.RestApiClient.GetCompanyProfiles(assetClassification.SecIds);

					assetClassification.Response = profiles?.Select(x => x.Tables.AssetClassification).ToList();
					// Null tables are filtered out before projection, so every row has the full
					// set of classification cells in the order listed.
					assetClassification.Rows = assetClassification.Response
						?.Where(x => x != null)
						.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.CompanyId),
								new (x.c_a_n_n_a_i_c_s),
								new (x.FinancialHealthGrade),
								new (x.FinancialHealthGradeAsOfDate),
								new (x.GrowthGrade),
								new (x.GrowthScore),
								new (x.MorningStarEconomySphereCode),
								new (x.MorningStarIndustryCode),
								new (x.MorningStarIndustryGroupCode),
								new (x.MorningStarSectorCode),
								new (x.n_a_c_e),
								new (x.n_a_i_c_s),
								new (x.ProfitabilityGrade),
								new (x.ProfitabilityGradeAsOfDate),
								new (x.s_i_c),
								new (x.SizeScore),
								new (x.StockType),
								new (x.StockTypeAsOfDate),
								new (x.StyleBox),
								new (x.StyleBoxAsOfDate),
								new (x.StyleScore),
								new (x.ValueScore),
							},
						});
					break;
				}
			case CompanyProfileReport companyProfile:
				{
					// Headquarter fields are read directly from each non-null profile, and the
					// boolean flag is turned into text with ToString before it becomes a cell.
					var profiles = this.RestApiClient.GetCompanyProfiles(companyProfile.SecIds);
					companyProfile.Response = profiles?.Select(x => x.Tables.CompanyProfile).ToList();
					companyProfile.Rows = companyProfile.Response
						?.Where(x => x != null)
						.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.CompanyId),
								new (x.AverageEmployeeNumber),
								new (x.ContactEmail),
								new (x.Headquarter.AddressLine1),
								new (x.Headquarter.City),
								new (x.Headquarter.Country),
								new (x.Headquarter.Fax),
								new (x.Headquarter.Homepage),
								new (x.Headquarter.Phone),
								new (x.Headquarter.PostalCode),
								new (x.Headquarter.Province),
								new (x.IsHeadOfficeSameWithRegisteredOffice.ToString()),
								new (x.TotalEmployeeNumber),
								new (x.TotalEmployeeNumberAsOfDate),
							},
						});
					break;
				}
			case HistoricalAssetClassificationReport historicalAssetClassification:
				{

					// Same shape as the asset classification branch, but it takes the historical
					// classification table from the company profiles.
					var profiles = this.RestApiClient.GetCompanyProfiles(historicalAssetClassification.SecIds);
					historicalAssetClassification.Response = profiles?.Select(x => x.Tables.HistoricalAssetClassification).ToList();
					historicalAssetClassification.Rows = historicalAssetClassification.Response
						?.Where(x => x != null)
						.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.CompanyId),
								new (x.AsOfDate),
								new (x.FinancialHealthGrade),
								new (x.GrowthScore),
								new (x.MorningStarEconomySphereCode),
								new (x.MorningStarIndustryCode),
								new (x.MorningStarIndustryGroupCode),
								new (x.MorningStarSectorCode),
								new (x.ProfitabilityGrade),
								new (x.SizeScore),
								new (x.StockType),
								new (x.StyleBox),
								new (x.StyleScore),
								new (x.ValueScore),
							},
						});
					break;
				}
			case OperationRatios1Report operationRatios1:
				{
					// Each Response entry is itself a collection; the rows flatten two levels, the
					// entry's items and then each item's Values, giving one row per value. For
					// example one record with two items holding four values each gives eight rows.
					var ratios = this.RestApiClient.GetOperationRatios(operationRatios1.SecIds);
					operationRatios1.Response = ratios?.Select(x => x.Tables.OperationRatiosRestate).ToList();
					operationRatios1.Rows = operationRatios1.Response
						?.Where(x => x != null).SelectMany(x => x.SelectMany(x => x.Values))
						.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.CompanyId),
								new (x.as_of_date),
								new (x.fiscal_year_end),
								new (x.period),
								new (x.report_type),
								new (x.assets_turnover),
								new (x.cap_ex_sales_ratio),
								new (x.capital_expenditureto_e_b_i_t_d_a),
								new (x.cash_conversion_cycle),
								new (x.days_in_inventory),
								new (x.days_in_payment),
								new (x.days_in_sales),
								new (x.e_b_i_t_d_a_margin),
								new (x.e_b_i_t_margin),
								new (x.f_c_f_net_income_ratio),
								new (x.f_c_f_sales_ratio),
								new (x.f_c_fto_c_f_o),
								new (x.fix_assets_turonver),
								new (x.gross_margin),
								new (x.interest_coverage),
								new (x.inventory_turnover),
								new (x.net_incomes_per_employee),
								new (x.net_margin),
								new (x.normalized_net_profit_margin),
								new (x.normalized_r_o_i_c),
								new (x.operation_margin),
								new (x.payment_turnover),
								new (x.pretax_margin),
								new (x.receivable_turnover),
								new (x.r_o_a),
								new (x.r_o_e),
								new (x.r_o_i_c),
								new (x.sales_per_employee),
								new (x.tax_rate),
								new (x.working_capital_turnover_ratio),
							},
						});
					break;
				}
			case OperationRatios2Report operationRatios2:
				{
					// Identical columns to the previous branch, but the data comes from the AOR
					// operation ratios table of the same client call.
					var ratios = this.RestApiClient.GetOperationRatios(operationRatios2.SecIds);
					operationRatios2.Response = ratios?.Select(x => x.Tables.OperationRatiosAOR).ToList();
					operationRatios2.Rows = operationRatios2.Response
						?.Where(x => x != null).SelectMany(x => x.SelectMany(x => x.Values))
						.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
								new (x.CompanyId),
								new (x.as_of_date),
								new (x.fiscal_year_end),
								new (x.period),
								new (x.report_type),
								new (x.assets_turnover),
								new (x.cap_ex_sales_ratio),
								new (x.capital_expenditureto_e_b_i_t_d_a),
								new (x.cash_conversion_cycle),
								new (x.days_in_inventory),
								new (x.days_in_payment),
								new (x.days_in_sales),
								new (x.e_b_i_t_d_a_margin),
								new (x.e_b_i_t_margin),
								new (x.f_c_f_net_income_ratio),
								new (x.f_c_f_sales_ratio),
								new (x.f_c_fto_c_f_o),
								new (x.fix_assets_turonver),
								new (x.gross_margin),
								new (x.interest_coverage),
								new (x.inventory_turnover),
								new (x.net_incomes_per_employee),
								new (x.net_margin),
								new (x.normalized_net_profit_margin),
								new (x.normalized_r_o_i_c),
								new (x.operation_margin),
								new (x.payment_turnover),
								new (x.pretax_margin),
								new (x.receivable_turnover),
								new (x.r_o_a),
								new (x.r_o_e),
								new (x.r_o_i_c),
								new (x.sales_per_employee),
								new (x.tax_rate),
								new (x.working_capital_turnover_ratio),
							},
						});
					break;
				}
			case EarningRatiosReport earningRatios:
				{
					// Earning ratios come from the operation ratios call, taking its
					// EarningRatiosRestate table; null tables are dropped before rows are made.
					var ratios = this.RestApiClient.GetOperationRatios(earningRatios.SecIds);

					earningRatios.Response = ratios?.Select(x => x.Tables.EarningRatiosRestate).ToList();
					earningRatios.Rows = earningRatios.Response
						?.Where(x => x != null)
						.Select(x => new ReportRow()
						{
							Cells = new List<ReportCell>()
							{
							},
						});
					break;
				}
		}
	}

	/// <summary>
	/// Only one parameter is returned. Its default is the first seeded value, which is null when
	/// the seed search finds nothing, and the same seeded sequence fills the combo box list.
	/// </summary>
	public override IEnumerable<ReportParameter> GetReportParameters()
	{
		var values = this.GetAvailableSecIds();
		return new List<ReportParameter>()
			{
				new (ReportParameterName.SecIds)
				{
					ValueType = ReportParameterValueType.CustomComboBox,
					Value = values.FirstOrDefault(),
					IsMandatory = true,
					Values = values,
					ContextMenu = new ()
					{
						Action = async (p, v, _) =>
						{
							var client = this.RestApiClient;
							// Only string input starts a search; any other value returns false and
							// leaves the parameter's values as they were.
							if (v is string s)
							{
								var available = client.SearchSecurityIds(s);
								// A null search result falls back to an empty list. The typed text
								// is added when it is not among the returned common names, so the
								// user's own entry stays selectable: typing "MSF" with results
								// that lack it gives those results plus "MSF" at the end.
								var values = available?.Results.Select(x => x.CommonName).ToList() ?? new List<string>(1);
								if (!values.Contains(s))
									values.Add(s);
								// The parameter's list is replaced outright, not merged, and true
								// is returned once it has been replaced.
								p.Values = values;
								return true;
							}
							return false;
						},
						Delay = 1000,
						MinimumStringLength = 2,
					},
				},
			};
	}

	/// <summary>
	/// Seed values come from a fixed search for "AAPL"; a null response gives an empty array, so
	/// the combo box starts empty with a null default.
	/// </summary>
	private IEnumerable<string> GetAvailableSecIds()
		=> this.RestApiClient.SearchSecurityIds("AAPL")?
			.Results.Select(x => x.CommonName) ?? Array.Empty<string>();

	/// <summary>
	/// Returns true unconditionally, without reading any state.
	/// </summary>
	public override bool UseStaticCodeProvider() => true;
}
