/*
 * Flattens four kinds of fundamentals records (balance sheet, cash flow statement, income
 * statement and historical returns) into ReportRow objects, one overload per record type. Each
 * overload builds a fresh row and appends one cell per field, in a fixed order, and always passes
 * null as the second AddCell argument. Because nothing else is recorded with a cell, its position
 * in the row is what ties it to the field it came from. The overloads share no state and may be
 * called in any order.
 */
namespace ElraZo
{
    #pragma warning disable CA1305, CA1031, CA1303, CA1307, CA1508, CA1510, CA1512, CA1848
    
    using System.Collections.Concurrent;
    using System.Text.Json;
    using ElraZo.JsonBinder;
    using ElraZo.Proto;
    using ElraZo.RestApi;
    using ElraZo.RestApi.Models.Auth;
    using ElraZo.RestApi.Models.Fundamentals;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.BusinessLayer.Utils.BackgroundWork;
    using IntegrationWork = TradingPlatform.BusinessLayer.Integration.BackgroundWork;
    using RestApiClient = ElraZo.RestApi.RestApiClient;

    public sealed partial class ElraZo : Vendor
    {
        /// <summary>
        /// Builds a row of 73 cells from a balance sheet record. If x is null, reading
        /// x.currency_id throws NullReferenceException before any row is returned. A cell's index
        /// equals its field's place in this sequence, starting at zero. For example,
        /// accounts_payable is the sixth cell added, so it sits at index 5.
        /// </summary>
        private ReportRow CreateReportRow(BalanceSheet x)
        {
            // A new row is made on every call, so rows built from different records never share
            // cells.
            var report        = new ReportRow();
            // The same four fields open all three statement overloads, in this order: currency,
            // fiscal year end, period, report type. Indexes 0 to 3 therefore hold the same fields
            // whichever statement the row came from.
            report.AddCell(x.currency_id, null);
            report.AddCell(x.fiscal_year_end, null);
            report.AddCell(x.period, null);
            report.AddCell(x.report_type, null);
            // Only the balance sheet row has accession_number at index 4. In the cash flow and
            // income rows, index 4 already holds a financial measure, so code must not read index
            // 4 the same way across row types.
            report.AddCell(x.accession_number, null);
            report.AddCell(x.accounts_payable, null);
            report.AddCell(x.accounts_receivable, null);
            report.AddCell(x.accumulated_depreciation, null);
            report.AddCell(x.allowance_for_doubtful_accounts_receivable, null);
            // The balance sheet row carries both b_s_file_date (index 9) and file_date (index 21,
            // added further down) as separate cells. Neither one replaces the other.
            report.AddCell(x.b_s_file_date, null);
            report.AddCell(x.capital_stock, null);
            report.AddCell(x.cash_and_cash_equivalents, null);
            report.AddCell(x.cash_cash_equivalents_and_marketable_securities, null);
            report.AddCell(x.common_stock, null);
            report.AddCell(x.common_stock_equity, null);
            report.AddCell(x.current_assets, null);
            report.AddCell(x.current_debt, null);
            report.AddCell(x.current_debt_and_capital_lease_obligation, null);
            report.AddCell(x.current_deferred_liabilities, null);
            report.AddCell(x.current_deferred_revenue, null);
            report.AddCell(x.current_liabilities, null);
            report.AddCell(x.file_date, null);
            report.AddCell(x.finished_goods, null);
            report.AddCell(x.fiscal_year_end_change, null);
            report.AddCell(x.form_type, null);
            report.AddCell(x.gains_losses_not_affecting_retained_earnings, null);
            report.AddCell(x.goodwill, null);
            report.AddCell(x.goodwill_and_other_intangible_assets, null);
            report.AddCell(x.gross_accounts_receivable, null);
            report.AddCell(x.gross_p_p_e, null);
            report.AddCell(x.income_tax_payable, null);
            report.AddCell(x.inventory, null);
            report.AddCell(x.invested_capital, null);
            report.AddCell(x.investments_and_advances, null);
            report.AddCell(x.long_term_debt, null);
            report.AddCell(x.long_term_debt_and_capital_lease_obligation, null);
            report.AddCell(x.long_term_investments, null);
            report.AddCell(x.net_debt, null);
            report.AddCell(x.net_p_p_e, null);
            report.AddCell(x.net_tangible_assets, null);
            report.AddCell(x.non_current_deferred_liabilities, null);
            report.AddCell(x.non_current_deferred_revenue, null);
            report.AddCell(x.non_current_deferred_taxes_liabilities, null);
            // number_of_share_holders appears in all three statement rows, but at a different
            // index in each. It is index 43 here, index 50 in the cash flow row and index 27 in
            // the income row, so the shared name does not imply a shared column.
            report.AddCell(x.number_of_share_holders, null);
            report.AddCell(x.ordinary_shares_number, null);
            report.AddCell(x.other_current_assets, null);
            report.AddCell(x.other_current_liabilities, null);
            report.AddCell(x.other_intangible_assets, null);
            report.AddCell(x.other_non_current_assets, null);
            report.AddCell(x.other_non_current_liabilities, null);
            report.AddCell(x.other_short_term_investments, null);
            report.AddCell(x.payables, null);
            report.AddCell(x.payables_and_accrued_expenses, null);
            report.AddCell(x.pensionand_other_post_retirement_benefit_plans_current, null);
            report.AddCell(x.period_ending_date, null);
            report.AddCell(x.raw_materials, null);
            report.AddCell(x.receivables, null);
            report.AddCell(x.retained_earnings, null);
            report.AddCell(x.share_issued, null);
            report.AddCell(x.stockholders_equity, null);
            report.AddCell(x.tangible_book_value, null);
            report.AddCell(x.total_assets, null);
            report.AddCell(x.total_capitalization, null);
            report.AddCell(x.total_debt, null);
            report.AddCell(x.total_equity, null);
            report.AddCell(x.total_equity_gross_minority_interest, null);
            report.AddCell(x.total_liabilities_net_minority_interest, null);
            report.AddCell(x.total_non_current_assets, null);
            report.AddCell(x.total_non_current_liabilities_net_minority_interest, null);
            report.AddCell(x.total_tax_payable, null);
            report.AddCell(x.tradeand_other_payables_non_current, null);
            report.AddCell(x.working_capital, null);
            // This is the 73rd and final cell. Inserting, removing or reordering any AddCell call
            // above moves every later cell to a new index.
            report.AddCell(x.work_in_process, null);
            // The values are passed through exactly as the record holds them. This method neither
            // converts nor validates them.
            return report;
        }
        /// <summary>
        /// Builds a row of 61 cells from a cash flow statement record. It shares only the first
        /// four cells' fields with the other statement rows. After those, the cells follow this
        /// method's own sequence.
        /// </summary>
        private ReportRow CreateReportRow(CashFlowStatement x)
        {
            var report        = new ReportRow();
            report.AddCell(x.currency_id, null);
            report.AddCell(x.fiscal_year_end, null);
            report.AddCell(x.period, null);
            report.AddCell(x.report_type, null);
            // The financial measures start here at index 4, with nothing between them and the
            // shared prefix. This is one position earlier than the balance sheet's measures, which
            // follow accession_number.
            report.AddCell(x.beginning_cash_position, null);
            report.AddCell(x.capital_expenditure, null);
            report.AddCell(x.cash_dividends_paid, null);
            report.AddCell(x.cash_flow_from_continuing_financing_activities, null);
            report.AddCell(x.cash_flow_from_continuing_investing_activities, null);
            report.AddCell(x.cash_flow_from_continuing_operating_activities, null);
            // c_f_file_date lands at index 10 and file_date at index 31. As in the balance sheet
            // row, the prefixed date comes before the plain file_date.
            report.AddCell(x.c_f_file_date, null);
            report.AddCell(x.change_in_account_payable, null);
            report.AddCell(x.change_in_inventory, null);
            report.AddCell(x.change_in_other_current_assets, null);
            report.AddCell(x.change_in_other_current_liabilities, null);
            report.AddCell(x.change_in_other_working_capital, null);
            report.AddCell(x.change_in_payable, null);
            report.AddCell(x.change_in_payables_and_accrued_expense, null);
            report.AddCell(x.change_in_receivables, null);
            report.AddCell(x.change_in_working_capital, null);
            report.AddCell(x.changes_in_account_receivables, null);
            report.AddCell(x.changes_in_cash, null);
            report.AddCell(x.common_stock_dividend_paid, null);
            report.AddCell(x.common_stock_issuance, null);
            report.AddCell(x.common_stock_payments, null);
            report.AddCell(x.deferred_income_tax, null);
            report.AddCell(x.deferred_tax, null);
            report.AddCell(x.depreciation_amortization_depletion, null);
            report.AddCell(x.depreciation_and_amortization, null);
            report.AddCell(x.effect_of_exchange_rate_changes, null);
            report.AddCell(x.end_cash_position, null);
            // file_date at index 31 is a separate cell from c_f_file_date. Both are always added,
            // even when the record holds the same value in each.
            report.AddCell(x.file_date, null);
            report.AddCell(x.financing_cash_flow, null);
            report.AddCell(x.fiscal_year_end_change, null);
            report.AddCell(x.free_cash_flow, null);
            report.AddCell(x.gain_loss_on_investment_securities, null);
            report.AddCell(x.investing_cash_flow, null);
            report.AddCell(x.issuance_of_capital_stock, null);
            report.AddCell(x.issuance_of_debt, null);
            report.AddCell(x.long_term_debt_issuance, null);
            report.AddCell(x.long_term_debt_payments, null);
            report.AddCell(x.net_business_purchase_and_sale, null);
            report.AddCell(x.net_common_stock_issuance, null);
            report.AddCell(x.net_income_from_continuing_operations, null);
            report.AddCell(x.net_investment_purchase_and_sale, null);
            report.AddCell(x.net_issuance_payments_of_debt, null);
            report.AddCell(x.net_long_term_debt_issuance, null);
            report.AddCell(x.net_other_financing_charges, null);
            report.AddCell(x.net_p_p_e_purchase_and_sale, null);
            report.AddCell(x.net_short_term_debt_issuance, null);
            report.AddCell(x.number_of_share_holders, null);
            report.AddCell(x.operating_cash_flow, null);
            report.AddCell(x.operating_gains_losses, null);
            report.AddCell(x.period_ending_date, null);
            report.AddCell(x.purchase_of_business, null);
            report.AddCell(x.purchase_of_investment, null);
            report.AddCell(x.purchase_of_p_p_e, null);
            report.AddCell(x.repayment_of_debt, null);
            report.AddCell(x.repurchase_of_capital_stock, null);
            report.AddCell(x.sale_of_investment, null);
            report.AddCell(x.stock_based_compensation, null);
            // The row ends with stock_based_compensation at index 60, giving 61 cells in total.
            return report;
        }
        /// <summary>
        /// Builds a row of 49 cells from an income statement record, with the same four-field
        /// prefix as the other statement overloads.
        /// </summary>
        private ReportRow CreateReportRow(IncomeStatement x)
        {
            var report        = new ReportRow();
            report.AddCell(x.currency_id, null);
            report.AddCell(x.fiscal_year_end, null);
            report.AddCell(x.period, null);
            report.AddCell(x.report_type, null);
            report.AddCell(x.cost_of_revenue, null);
            report.AddCell(x.diluted_n_i_availto_com_stockholders, null);
            report.AddCell(x.e_b_i_t, null);
            report.AddCell(x.e_b_i_t_d_a, null);
            // Here file_date (index 8) comes before i_s_file_date (index 15). This is the reverse
            // of the balance sheet and cash flow rows, where the prefixed date is added first.
            // Relative order alone therefore cannot tell which date cell is which.
            report.AddCell(x.file_date, null);
            report.AddCell(x.fiscal_year_end_change, null);
            report.AddCell(x.gain_on_sale_of_security, null);
            report.AddCell(x.general_and_administrative_expense, null);
            report.AddCell(x.gross_profit, null);
            report.AddCell(x.interest_expense, null);
            report.AddCell(x.interest_expense_non_operating, null);
            report.AddCell(x.i_s_file_date, null);
            report.AddCell(x.net_income, null);
            report.AddCell(x.net_income_common_stockholders, null);
            report.AddCell(x.net_income_continuous_operations, null);
            report.AddCell(x.net_income_from_continuing_and_discontinued_operation, null);
            report.AddCell(x.net_income_from_continuing_operation_net_minority_interest, null);
            report.AddCell(x.net_income_including_noncontrolling_interests, null);
            report.AddCell(x.net_interest_income, null);
            report.AddCell(x.net_non_operating_interest_income_expense, null);
            // normalized_e_b_i_t_d_a is its own cell at index 24, distinct from e_b_i_t_d_a at
            // index 7. Both are added unchanged.
            report.AddCell(x.normalized_e_b_i_t_d_a, null);
            report.AddCell(x.normalized_income, null);
            report.AddCell(x.normalized_pre_tax_income, null);
            report.AddCell(x.number_of_share_holders, null);
            report.AddCell(x.operating_expense, null);
            report.AddCell(x.operating_income, null);
            report.AddCell(x.operating_revenue, null);
            report.AddCell(x.other_gn_a, null);
            report.AddCell(x.other_income_expense, null);
            report.AddCell(x.other_non_operating_income_expenses, null);
            report.AddCell(x.period_ending_date, null);
            report.AddCell(x.pretax_income, null);
            report.AddCell(x.reconciled_cost_of_revenue, null);
            report.AddCell(x.reconciled_depreciation, null);
            report.AddCell(x.research_and_development, null);
            report.AddCell(x.selling_and_marketing_expense, null);
            report.AddCell(x.selling_general_and_administration, null);
            report.AddCell(x.tax_effect_of_unusual_items, null);
            report.AddCell(x.tax_provision, null);
            // tax_rate_for_calcs is added like every other field, with no scaling or conversion to
            // a percentage.
            report.AddCell(x.tax_rate_for_calcs, null);
            report.AddCell(x.total_expenses, null);
            report.AddCell(x.total_operating_income_as_reported, null);
            report.AddCell(x.total_revenue, null);
            report.AddCell(x.total_unusual_items, null);
            report.AddCell(x.total_unusual_items_excluding_goodwill, null);
            // The last cell is total_unusual_items_excluding_goodwill at index 48, giving 49 cells
            // in total.
            return report;
        }
        /// <summary>
        /// Builds a four-cell row from a historical returns record: ShareClassId, AsOfDate, Period
        /// and TotalReturn at indexes 0 to 3. It does not share the statement overloads' prefix, so
        /// index 0 here holds a share class id rather than a currency.
        /// </summary>
        private ReportRow CreateReportRow(HistoricalReturns x)
        {
            var report        = new ReportRow();
            report.AddCell(x.ShareClassId, null);
            report.AddCell(x.AsOfDate, null);
            report.AddCell(x.Period, null);
            // TotalReturn is the only measure in this row and is always its last cell, at index 3.
            report.AddCell(x.TotalReturn, null);
            return report;
        }
    }
}
