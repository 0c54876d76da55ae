/*
 * Builds three fundamentals reports from one shared pattern. Each private builder reads a Symbol
 * from the request's report settings, declares the report's columns, stops early if cancellation
 * was requested, and then passes this.restClient, a one-element array holding the symbol's Id and
 * the request's cancellation token to 낤.낤냟.낰. Only the first root object of the returned array is
 * used: its Results are flattened into ReportRow objects keyed by each period's PeriodId. 냤 reads
 * restated cash flow statements, 냡 reads restated income statements and 낙 reads valuation
 * historical returns. Every exit path returns the Report built so far instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using ElraZo.RestApi;
using ElraZo.RestApi.Models;
using ElraZo.RestApi.Models.Fundamentals;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using a;
using 낤;

namespace ElraZo
{
    public sealed partial class ElraZo : Vendor
    {
        /// <summary>
        /// Returns the cash flow report for the symbol in the request settings. The report has no
        /// columns if no symbol is set, has columns but no rows if cancellation was already
        /// requested or nothing usable came back, and has one row per cash flow period otherwise.
        /// </summary>
        private TradingPlatform.BusinessLayer.Report 냤(
          TradingPlatform.BusinessLayer.ReportRequestParameters x)
        {
            // The report is created first so that each early return below hands back a valid,
            // possibly empty, object rather than null.
            TradingPlatform.BusinessLayer.Report instance = new TradingPlatform.BusinessLayer.Report();
            Symbol symbol;
            // The settings key comes from r.낭난(), the same key all three builders use. A missing
            // or null symbol ends the method before any columns are added, so the caller gets a
            // completely bare report.
            if ((symbol = x.ReportType.Settings.GetValue<Symbol>(r.낭난())) == null)
                return instance;
            // Four text columns come first. Their identifiers (r.냶냂, r.넌낰, r.넌낣, r.넌냯) are shared
            // with 냡, so changing what r returns for them changes both reports.
            instance.AddColumn(r.냶냂(), ComparingType.Text);
            instance.AddColumn(r.넌낰(), ComparingType.Text);
            instance.AddColumn(r.넌낣(), ComparingType.Text);
            instance.AddColumn(r.넌냯(), ComparingType.Text);
            // Numeric columns follow from here to the end of the list. They are added before any
            // rows, so the column layout exists even when the fetch fails.
            instance.AddColumn(r.냶냔(), ComparingType.Number);
            instance.AddColumn(r.냶냦(), ComparingType.Number);
            instance.AddColumn(r.냶냳(), ComparingType.Number);
            instance.AddColumn(r.냶넋(), ComparingType.Number);
            instance.AddColumn(r.냶냍(), ComparingType.Number);
            instance.AddColumn(r.냶냉(), ComparingType.Number);
            instance.AddColumn(r.냶냰(), ComparingType.Number);
            instance.AddColumn(r.냶넆(), ComparingType.Number);
            instance.AddColumn(r.냶냨(), ComparingType.Number);
            instance.AddColumn(r.냶냺(), ComparingType.Number);
            instance.AddColumn(r.냶낳(), ComparingType.Number);
            instance.AddColumn(r.냶냈(), ComparingType.Number);
            instance.AddColumn(r.냶낛(), ComparingType.Number);
            instance.AddColumn(r.냶냫(), ComparingType.Number);
            instance.AddColumn(r.냶넀(), ComparingType.Number);
            instance.AddColumn(r.냶냹(), ComparingType.Number);
            instance.AddColumn(r.냶넉(), ComparingType.Number);
            instance.AddColumn(r.냶낥(), ComparingType.Number);
            instance.AddColumn(r.냶낼(), ComparingType.Number);
            instance.AddColumn(r.냶냥(), ComparingType.Number);
            instance.AddColumn(r.냶냽(), ComparingType.Number);
            instance.AddColumn(r.냶낝(), ComparingType.Number);
            instance.AddColumn(r.냶낹(), ComparingType.Number);
            instance.AddColumn(r.냶내(), ComparingType.Number);
            instance.AddColumn(r.냶낯(), ComparingType.Number);
            instance.AddColumn(r.냶낪(), ComparingType.Number);
            instance.AddColumn(r.냶낱(), ComparingType.Number);
            instance.AddColumn(r.냶냖(), ComparingType.Number);
            instance.AddColumn(r.냶냓(), ComparingType.Number);
            instance.AddColumn(r.냶냋(), ComparingType.Number);
            instance.AddColumn(r.냶냷(), ComparingType.Number);
            instance.AddColumn(r.냶냌(), ComparingType.Number);
            instance.AddColumn(r.냶냊(), ComparingType.Number);
            instance.AddColumn(r.냶냛(), ComparingType.Number);
            instance.AddColumn(r.냶낧(), ComparingType.Number);
            instance.AddColumn(r.냶냲(), ComparingType.Number);
            instance.AddColumn(r.냶넂(), ComparingType.Number);
            instance.AddColumn(r.냶냏(), ComparingType.Number);
            instance.AddColumn(r.냶널(), ComparingType.Number);
            instance.AddColumn(r.냶냢(), ComparingType.Number);
            instance.AddColumn(r.냶냙(), ComparingType.Number);
            instance.AddColumn(r.냶넅(), ComparingType.Number);
            instance.AddColumn(r.냶냑(), ComparingType.Number);
            instance.AddColumn(r.냶나(), ComparingType.Number);
            instance.AddColumn(r.냶넍(), ComparingType.Number);
            instance.AddColumn(r.냶냅(), ComparingType.Number);
            instance.AddColumn(r.냶넑(), ComparingType.Number);
            instance.AddColumn(r.냶낞(), ComparingType.Number);
            instance.AddColumn(r.냶낮(), ComparingType.Number);
            instance.AddColumn(r.냶냐(), ComparingType.Number);
            instance.AddColumn(r.냎낿(), ComparingType.Number);
            instance.AddColumn(r.냎낒(), ComparingType.Number);
            instance.AddColumn(r.냎낭(), ComparingType.Number);
            instance.AddColumn(r.냎넌(), ComparingType.Number);
            instance.AddColumn(r.냎냶(), ComparingType.Number);
            instance.AddColumn(r.냎냎(), ComparingType.Number);
            instance.AddColumn(r.냎낰(), ComparingType.Number);
            // Cancellation is checked only once, after the columns are declared. From here on, the
            // token is simply handed to 낤.낤냟.낰.
            if (x.CancellationToken.IsCancellationRequested)
                return instance;
            try
            {
                // The symbol Id is wrapped in a one-element array because the call takes an array
                // of identifiers. Any exception it raises is handled by the catch below.
                FundamentalReportRootObject<FinancialInformationTable>[] source = 낤.낤냟.낰(this.restClient, new string[1]
                {
          symbol.Id
                }, x.CancellationToken);
                // Returns early on an empty array. FirstOrDefault would give null in that case
                // anyway, so this check and the next one both lead to a report with no rows.
                if (!source.Any())
                    return instance;
                FundamentalReportRootObject<FinancialInformationTable> rootObject;
                // Only the first root object is read. Any further entries in source are ignored.
                if ((rootObject = source.FirstOrDefault()) == null)
                    return instance;
                // The query walks Results to FinancialStatements.Restate, keeps entries whose
                // CashFlowStatement is set, drops null inner collections and flattens each
                // remaining collection's pair Values, discarding the keys. For example, two
                // results, each holding two non-null inner collections of four periods, give 2 × 2
                // × 4 = 16 rows. ToArray runs the whole query before AddRange is called. As a
                // result, an exception partway through, such as a null FinancialStatements, adds
                // no rows at all rather than a partial set.
                instance.Rows.AddRange(rootObject.Results
                    .Select(f => f.FinancialStatements.Restate)
                    .Where(f => f.CashFlowStatement != null)
                    .Select(f => f.CashFlowStatement)
                    .Where(d => d != null)
                    .SelectMany(d => d.Where(s => s != null))
                    .SelectMany(d => d.Select(p => p.Value))
                    .Select(c => new TradingPlatform.BusinessLayer.ReportRow(c.PeriodId, new object[]
                {
          (object) c.FiscalQuarter,
          (object) c.StartDate,
          (object) c.EndDate,
          (object) c.BeginningCashPosition,
          (object) c.ChangesInCash,
          (object) c.ChangesInAccountsPayable,
          (object) c.ChangesInAccountsReceivables,
          (object) c.ChangesInInventories,
          (object) c.ChangesInPrepaids,
          (object) c.ChangesInWorkingCapital,
          (object) c.CapitalExpenditure,
          (object) c.CashDividendsPaid,
          (object) c.CashFlowFinancing,
          (object) c.CashFlowFinancingOthers,
          (object) c.CashFlowForExchangeDifferentialTranslations,
          (object) c.CashFlowHedgings,
          (object) c.CashFlowInvesting,
          (object) c.CashFlowInvestingOthers,
          (object) c.CashFlowOperation,
          (object) c.CashFlowOperationOthers,
          (object) c.DeferredTaxes,
          (object) c.CommonStockDividend,
          (object) c.DepreciationAndAmortization,
          (object) c.FundsReceivedFromBondsIssuance,
          (object) c.FundsReceivedFromCreditLines,
          (object) c.FundsReceivedFromNonCurrentBorrowingsProceeds,
          (object) c.FundsReturnedFromBondRedemption,
          (object) c.FundsReturnedFromCreditLines,
          (object) c.FundsReturnedFromNonCurrentBorrowingsPayments,
          (object) c.IncomeTaxesPayable,
          (object) c.InterestExpenseCashFlowStatement,
          (object) c.InterestReceivedCashFlowStatement,
          (object) c.InventoriesAdjustments,
          (object) c.Liquidation,
          (object) c.NetDecreaseIncreaseInCash,
          (object) c.NetDecreaseIncreaseInOtherCash,
          (object) c.NetDecreaseIncreaseInSecuritiesClasificationAvailableForSale,
          (object) c.NetDecreaseIncreaseInSecuritiesClasificationHeldForTrading,
          (object) c.NetDecreaseIncreaseInSecuritiesClasificationHeldToMaturity,
          (object) c.NetIncome,
          (object) c.NetChangesInCurrentBorrowings,
          (object) c.NetChangesInNonCurrentBorrowings,
          (object) c.NetProceedsRepaymentsFromLongTermDebt,
          (object) c.OtherChangesInCash,
          (object) c.OtherChangesInOtherReceivables,
          (object) c.OtherTaxesPayable,
          (object) c.PayablesAndAccruedExpenses,
          (object) c.ProceedsFromIssuanceOfCapitalStock,
          (object) c.ProceedsFromIssuanceOfOtherEquityInstruments,
          (object) c.PurchasesAndDisposalsOfIntangibles,
          (object) c.PurchasesAndDisposalsOfInvestments,
          (object) c.ReconciledDepreciation,
          (object) c.ReconciledGainLossOnSaleOfAssets,
          (object) c.ReconciledIncomeLoss,
          (object) c.RepaymentsForCapitalStock,
          (object) c.RepaymentsOfOtherEquityInstruments,
          (object) c.ResultsOfExchangeDifferentials,
          (object) c.SaleAndPurchaseOfBusiness,
          (object) c.OtherSaleAndPurchaseOfBusiness,
          (object) c.SaleAndPurchaseOfPPE,
          (object) c.SaleAndPurchaseOfPropertyInvestment,
          (object) c.SaleOfExpenditures,
          (object) c.TaxBenefitFromStockBasedCompensation,
          (object) c.TaxesRefundPaid,
          (object) c.WorkingCapitalAdjustment
                })).ToArray());
            }
            catch (Exception ex)
            {
                // Any exception is logged at Error level with a null message, and the report is
                // returned with its columns and no rows. Nothing is rethrown to the caller.
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, (string)null,
                    TradingPlatform.BusinessLayer.LoggingLevel.Error);
                return instance;
            }
            // Reached only after rows have been added successfully.
            return instance;
        }

        /// <summary>
        /// Returns the income statement report. It follows the same sequence as 냤, with the same
        /// early returns and error handling, but projects the IncomeStatement entries of each
        /// restated result.
        /// </summary>
        private TradingPlatform.BusinessLayer.Report 냡(
          TradingPlatform.BusinessLayer.ReportRequestParameters x)
        {
            TradingPlatform.BusinessLayer.Report instance = new TradingPlatform.BusinessLayer.Report();
            Symbol symbol;
            // Uses the same settings key as the other builders. A null symbol returns the report
            // before any columns exist.
            if ((symbol = x.ReportType.Settings.GetValue<Symbol>(r.낭난())) == null)
                return instance;
            // These four text column identifiers are the same ones 냤 uses.
            instance.AddColumn(r.냶냂(), ComparingType.Text);
            instance.AddColumn(r.넌낰(), ComparingType.Text);
            instance.AddColumn(r.넌낣(), ComparingType.Text);
            instance.AddColumn(r.넌냯(), ComparingType.Text);
            // The numeric columns start here. A few identifiers are reused from the cash flow
            // layout (r.냶냖, r.냶냋, r.냶넑, r.냶냐), so these two reports share those column names.
            instance.AddColumn(r.냎낣(), ComparingType.Number);
            instance.AddColumn(r.냎냯(), ComparingType.Number);
            instance.AddColumn(r.냎냬(), ComparingType.Number);
            instance.AddColumn(r.냎납(), ComparingType.Number);
            instance.AddColumn(r.냶냖(), ComparingType.Number);
            instance.AddColumn(r.냶냋(), ComparingType.Number);
            instance.AddColumn(r.냎낷(), ComparingType.Number);
            instance.AddColumn(r.냎냂(), ComparingType.Number);
            instance.AddColumn(r.냎낤(), ComparingType.Number);
            instance.AddColumn(r.냎냭(), ComparingType.Number);
            instance.AddColumn(r.냎너(), ComparingType.Number);
            instance.AddColumn(r.냎난(), ComparingType.Number);
            instance.AddColumn(r.냎냣(), ComparingType.Number);
            instance.AddColumn(r.냎넎(), ComparingType.Number);
            instance.AddColumn(r.냎냤(), ComparingType.Number);
            instance.AddColumn(r.냎냡(), ComparingType.Number);
            instance.AddColumn(r.냎낙(), ComparingType.Number);
            instance.AddColumn(r.냎낗(), ComparingType.Number);
            instance.AddColumn(r.냎냕(), ComparingType.Number);
            instance.AddColumn(r.냎냀(), ComparingType.Number);
            instance.AddColumn(r.냎냞(), ComparingType.Number);
            instance.AddColumn(r.냎냼(), ComparingType.Number);
            instance.AddColumn(r.냎넄(), ComparingType.Number);
            instance.AddColumn(r.냶넑(), ComparingType.Number);
            instance.AddColumn(r.냎냮(), ComparingType.Number);
            instance.AddColumn(r.냎냴(), ComparingType.Number);
            instance.AddColumn(r.냎냖(), ComparingType.Number);
            instance.AddColumn(r.냎냄(), ComparingType.Number);
            instance.AddColumn(r.냎냋(), ComparingType.Number);
            instance.AddColumn(r.냎낟(), ComparingType.Number);
            instance.AddColumn(r.냶냐(), ComparingType.Number);
            instance.AddColumn(r.냎냆(), ComparingType.Number);
            instance.AddColumn(r.냎냘(), ComparingType.Number);
            instance.AddColumn(r.냎날(), ComparingType.Number);
            instance.AddColumn(r.냎남(), ComparingType.Number);
            instance.AddColumn(r.냎낺(), ComparingType.Number);
            instance.AddColumn(r.냎낚(), ComparingType.Number);
            instance.AddColumn(r.냎냸(), ComparingType.Number);
            instance.AddColumn(r.냎낸(), ComparingType.Number);
            instance.AddColumn(r.냎낦(), ComparingType.Number);
            instance.AddColumn(r.냎낽(), ComparingType.Number);
            instance.AddColumn(r.냎냵(), ComparingType.Number);
            instance.AddColumn(r.냎냚(), ComparingType.Number);
            instance.AddColumn(r.냎냇(), ComparingType.Number);
            instance.AddColumn(r.냎넁(), ComparingType.Number);
            // This is the single cancellation check before the network-facing call. If
            // cancellation is requested later, only the token passed below can observe it.
            if (x.CancellationToken.IsCancellationRequested)
                return instance;
            try
            {
                // Makes the same call as in 냤, with the same arguments, so each report request
                // makes its own call even when the same symbol is reported twice.
                FundamentalReportRootObject<FinancialInformationTable>[] source = 낤.낤냟.낰(this.restClient, new string[1]
                {
          symbol.Id
                }, x.CancellationToken);
                if (!source.Any())
                    return instance;
                FundamentalReportRootObject<FinancialInformationTable> rootObject;
                if ((rootObject = source.FirstOrDefault()) == null)
                    return instance;
                // The query filters on IncomeStatement rather than CashFlowStatement but flattens
                // in the same way. Null entries inside each statement collection are skipped, and
                // each remaining entry contributes one row per pair Value. Because ToArray
                // completes before AddRange, a failure inside the projection leaves Rows empty.
                instance.Rows.AddRange(rootObject.Results
                    .Select(f => f.FinancialStatements.Restate)
                    .Where(f => f.IncomeStatement != null)
                    .Select(f => f.IncomeStatement)
                    .Where(d => d != null)
                    .SelectMany(d => d.Where(s => s != null))
                    .SelectMany(d => d.Select(p => p.Value))
                    .Select(c => new TradingPlatform.BusinessLayer.ReportRow(c.PeriodId, new object[]
                {
          (object) c.FiscalQuarter,
          (object) c.StartDate,
          (object) c.EndDate,
          (object) c.BasicEPS,
          (object) c.BasicEPSOtherGainsLosses,
          (object) c.BasicEPSContinuingOperations,
          (object) c.BasicEPSDiscontinuousOperations,
          (object) c.BasicAccountingChange,
          (object) c.BasicCumulativeEffect,
          (object) c.BasicExtraordinaryItems,
          (object) c.BasicNonRecurringEvents,
          (object) c.BasicClaimsAndChargesForDiscontinuedBusiness,
          (object) c.CostOfRevenue,
          (object) c.OperatingIncome,
          (object) c.OperatingExpenses,
          (object) c.ResearchAndDevelopment,
          (object) c.SellingGeneralAndAdministration,
          (object) c.SellingAndMarketingExpense,
          (object) c.DepreciationAmortizationDepletionIncomeStatement,
          (object) c.RentandLandingFees,
          (object) c.SalariesAndWages,
          (object) c.MaintenanceAndRepairs,
          (object) c.SpecialIncomeCharges,
          (object) c.RestructuringAndMergerAcquisition,
          (object) c.OtherSpecialCharges,
          (object) c.DiscontinuedOperations,
          (object) c.EBIT,
          (object) c.EBITDA,
          (object) c.NetIncomeContinuousOperations,
          (object) c.MTJ,
          (object) c.EpsForAcquisitions,
          (object) c.EpsForInvestments,
          (object) c.GainOnSaleOfBusiness,
          (object) c.GainOnSaleOfSecurity,
          (object) c.InterestExpense,
          (object) c.InterestIncome,
          (object) c.InterestIncomeAfterProvisionForLoanLoss,
          (object) c.InterestIncomeBeforeProvisionForLoanLoss,
          (object) c.NetIncome,
          (object) c.NetIncomeCommonStockholders,
          (object) c.NetIncomeContinuousOperationsCommonStockholders,
          (object) c.NetIncomeDiscontinuousOperations,
          (object) c.NetIncomeExtraordinary,
          (object) c.NetIncomeIncludingNoncontrollingInterests,
          (object) c.NetIncomeTttributableToMinorityInterest,
          (object) c.NetIncomeTttributableToNoncontrollingInterest,
          (object) c.NetInterestIncome,
          (object) c.Minorities,
          (object) c.NormalizedEarningsBasic,
          (object) c.ProvisionForLoanLostAndReceivables,
          (object) c.PreferredStockDividends,
          (object) c.PretaxIncome,
          (object) c.ProfessionalExpenseAndContractServicesExpense,
          (object) c.RentalExpenseBuildingsAndVehicles,
          (object) c.TaxProvision,
          (object) c.OtherIncomeExpense,
          (object) c.TotalExpenses,
          (object) c.TotalMoneyMarketInvestments,
          (object) c.TotalOtherIncomeExpenses,
          (object) c.TotalPremiumsEarned,
          (object) c.TotalRevenue,
          (object) c.TotalRevenueAsReported
                })).ToArray());
            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so the caller sees the column layout with no
                // rows rather than an exception.
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, (string)null,
                    TradingPlatform.BusinessLayer.LoggingLevel.Error);
                return instance;
            }
            return instance;
        }

        /// <summary>
        /// Returns the valuation report. Unlike 냤 and 냡, it reads Valuation.HistoricalReturns
        /// directly from each result, with no Restate step and no nested statement collections.
        /// </summary>
        private TradingPlatform.BusinessLayer.Report 낙(
          TradingPlatform.BusinessLayer.ReportRequestParameters x)
        {
            TradingPlatform.BusinessLayer.Report instance = new TradingPlatform.BusinessLayer.Report();
            Symbol symbol;
            if ((symbol = x.ReportType.Settings.GetValue<Symbol>(r.낭난())) == null)
                return instance;
            // This report declares four columns in total: three text columns and one numeric
            // column. None of their identifiers are shared with the statement reports.
            instance.AddColumn(r.낭냨(), ComparingType.Text);
            instance.AddColumn(r.낭냱(), ComparingType.Text);
            instance.AddColumn(r.낭냠(), ComparingType.Text);
            instance.AddColumn(r.낭넃(), ComparingType.Number);
            // This is the same early exit as in the other builders. A cancelled request still gets
            // its columns but no rows.
            if (x.CancellationToken.IsCancellationRequested)
                return instance;
            try
            {
                // Makes the same call and passes the same single-symbol array as the statement
                // reports.
                FundamentalReportRootObject<FinancialInformationTable>[] source = 낤.낤냟.낰(this.restClient, new string[1]
                {
          symbol.Id
                }, x.CancellationToken);
                if (!source.Any())
                    return instance;
                FundamentalReportRootObject<FinancialInformationTable> rootObject;
                // As in the other builders, only the first root object contributes rows.
                if ((rootObject = source.FirstOrDefault()) == null)
                    return instance;
                // Each result's HistoricalReturns collection, when not null, is flattened through
                // its pair Values. Each value becomes a row keyed by PeriodId and holding
                // ValuationDate, Enterprise and MarketValue. A null Valuation on any result throws
                // inside the query and is handled by the catch, and no rows are added.
                instance.Rows.AddRange(rootObject.Results
                    .Select(f => f.Valuation.HistoricalReturns)
                    .Where(d => d != null)
                    .SelectMany(d => d.Select(p => p.Value))
                    .Select(c => new TradingPlatform.BusinessLayer.ReportRow(c.PeriodId, new object[]
                {
          (object) c.ValuationDate,
          (object) c.Enterprise,
          (object) c.MarketValue
                })).ToArray());
            }
            catch (Exception ex)
            {
                // Failures are logged at Error level and the report is returned without rows, the
                // same as in the other two builders.
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, (string)null,
                    TradingPlatform.BusinessLayer.LoggingLevel.Error);
                return instance;
            }
            // The normal exit, reached after the rows built from HistoricalReturns have been
            // added.
            return instance;
        }
    }
}
