using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals;

public class CashFlowStatement
{
    /// <summary>
    /// This is the 3-letter currency code defined in ISO 4217.
    /// </summary>
    [JsonPropertyName("currency_id")]
    public string currency_id { get; set; }

    /// <summary>
    /// This is the fiscal period end for the company's accounting year in the format (MM-dd).
    /// </summary>
    [JsonPropertyName("fiscal_year_end")]
    public string fiscal_year_end { get; set; }

    /// <summary>
    /// This is an indicator of the time period that the data represents (Q1, Q2, Q3, Q4) for quarterly financial statements and (FY) for annual financial statements.
    /// </summary>
    [JsonPropertyName("period")]
    public string period { get; set; }

    /// <summary>
    /// This is an indicator of the type of report (quarterly (Q), interim (I) or annual (A)).
    /// </summary>
    [JsonPropertyName("report_type")]
    public string report_type { get; set; }

    /// <summary>
    /// The cash position at the beginning of the fiscal period.
    /// </summary>
    [JsonPropertyName("beginning_cash_position")]
    public float beginning_cash_position { get; set; }

    /// <summary>
    /// This is capital spending during the period required to maintain or increase total assets. This is a company's investments in non-current assets.
    /// </summary>
    [JsonPropertyName("capital_expenditure")]
    public float capital_expenditure { get; set; }

    /// <summary>
    /// This is the actual amount of dividends paid in cash during the period.
    /// </summary>
    [JsonPropertyName("cash_dividends_paid")]
    public float cash_dividends_paid { get; set; }

    /// <summary>
    /// This is the net cash generated from the sale or purchase of stock and debt and other financing activities.
    /// </summary>
    [JsonPropertyName("cash_flow_from_continuing_financing_activities")]
    public float cash_flow_from_continuing_financing_activities { get; set; }

    /// <summary>
    /// This is the net cash generated from the sale or purchase of securities.
    /// </summary>
    [JsonPropertyName("cash_flow_from_continuing_investing_activities")]
    public float cash_flow_from_continuing_investing_activities { get; set; }

    /// <summary>
    /// This is the net cash generated from continuing day-to-day business operations.
    /// </summary>
    [JsonPropertyName("cash_flow_from_continuing_operating_activities")]
    public float cash_flow_from_continuing_operating_activities { get; set; }

    /// <summary>
    /// This is the date the company filed the cash flow statement with the SEC or Canadian equivalent.
    /// </summary>
    [JsonPropertyName("c_f_file_date")]
    public string c_f_file_date { get; set; }

    /// <summary>
    /// This is the increase or decrease in accounts payable during the reporting period.
    /// </summary>
    [JsonPropertyName("change_in_account_payable")]
    public float change_in_account_payable { get; set; }

    /// <summary>
    /// This is the increase or decrease in inventory during the reporting period.
    /// </summary>
    [JsonPropertyName("change_in_inventory")]
    public float change_in_inventory { get; set; }

    /// <summary>
    /// This is the increase or decrease in other current assets.
    /// </summary>
    [JsonPropertyName("change_in_other_current_assets")]
    public float change_in_other_current_assets { get; set; }

    /// <summary>
    /// This is the increase or decrease in other current liabilities.
    /// </summary>
    [JsonPropertyName("change_in_other_current_liabilities")]
    public float change_in_other_current_liabilities { get; set; }

    /// <summary>
    /// This is the increase or decrease in other working capital.
    /// </summary>
    [JsonPropertyName("change_in_other_working_capital")]
    public float change_in_other_working_capital { get; set; }

    /// <summary>
    /// This is the increase or decrease in accounts payable.
    /// </summary>
    [JsonPropertyName("change_in_payable")]
    public float change_in_payable { get; set; }

    /// <summary>
    /// This is the increase or decrease in payables and accrued expense.
    /// </summary>
    [JsonPropertyName("change_in_payables_and_accrued_expense")]
    public float change_in_payables_and_accrued_expense { get; set; }

    /// <summary>
    /// This is the increase or decrease in accounts receivable.
    /// </summary>
    [JsonPropertyName("change_in_receivables")]
    public float change_in_receivables { get; set; }

    /// <summary>
    /// This is the increase or decrease in working capital.
    /// </summary>
    [JsonPropertyName("change_in_working_capital")]
    public float change_in_working_capital { get; set; }

    /// <summary>
    /// This is the net increase or decrease in accounts receivable.
    /// </summary>
    [JsonPropertyName("changes_in_account_receivables")]
    public float changes_in_account_receivables { get; set; }

    /// <summary>
    /// This is the overall net increase or decrease in cash and cash equivalents.
    /// </summary>
    [JsonPropertyName("changes_in_cash")]
    public float changes_in_cash { get; set; }

    /// <summary>
    /// This is the amount paid out as common stock dividends.
    /// </summary>
    [JsonPropertyName("common_stock_dividend_paid")]
    public float common_stock_dividend_paid { get; set; }

    /// <summary>
    /// This is the amount of common stock issued.
    /// </summary>
    [JsonPropertyName("common_stock_issuance")]
    public float common_stock_issuance { get; set; }

    /// <summary>
    /// This is the amount of cash paid as a result of stock repurchases and other common stock issuance activities.
    /// </summary>
    [JsonPropertyName("common_stock_payments")]
    public float common_stock_payments { get; set; }

    /// <summary>
    /// This is the portion of income tax expense not currently payable because of temporary differences between the accounting for certain revenues and expenses chosen for income tax purposes.
    /// </summary>
    [JsonPropertyName("deferred_income_tax")]
    public float deferred_income_tax { get; set; }

    /// <summary>
    /// This is net deferred tax.
    /// </summary>
    [JsonPropertyName("deferred_tax")]
    public float deferred_tax { get; set; }

    /// <summary>
    /// This is a summation of Depreciation, Amortization and Depletion disclosed in the cash flow statement.
    /// </summary>
    [JsonPropertyName("depreciation_amortization_depletion")]
    public float depreciation_amortization_depletion { get; set; }

    /// <summary>
    /// This is a non-cash charge to earnings to expense capitalized assets, such as property, plant and machinery over their useful lives.
    /// </summary>
    [JsonPropertyName("depreciation_and_amortization")]
    public float depreciation_and_amortization { get; set; }

    /// <summary>
    /// This is the effect of changes in foreign exchange rates give the balance of assets and liabilities held in foreign currencies.
    /// </summary>
    [JsonPropertyName("effect_of_exchange_rate_changes")]
    public float effect_of_exchange_rate_changes { get; set; }

    /// <summary>
    /// This is the cash position at the end of the fiscal period.
    /// </summary>
    [JsonPropertyName("end_cash_position")]
    public float end_cash_position { get; set; }

    /// <summary>
    /// This is the date this statement was issued.
    /// </summary>
    [JsonPropertyName("file_date")]
    public string file_date { get; set; }

    /// <summary>
    /// This is the amount of cash used by or generated from financing activities.
    /// </summary>
    [JsonPropertyName("financing_cash_flow")]
    public float financing_cash_flow { get; set; }

    /// <summary>
    /// This indicates if the company has changed the last day of the fiscal year from the last reporting year to the most recent year.
    /// </summary>
    [JsonPropertyName("fiscal_year_end_change")]
    public bool fiscal_year_end_change { get; set; }

    /// <summary>
    /// This is the cash a company generates from operating activities after expenses, interest payments and capital expenditures.
    /// </summary>
    [JsonPropertyName("free_cash_flow")]
    public float free_cash_flow { get; set; }

    /// <summary>
    /// This is a holding period gain or loss that a company experiences due to its investment in other companies.
    /// </summary>
    [JsonPropertyName("gain_loss_on_investment_securities")]
    public float gain_loss_on_investment_securities { get; set; }

    /// <summary>
    /// This is the amount of cash used by or generated from investing activities.
    /// </summary>
    [JsonPropertyName("investing_cash_flow")]
    public float investing_cash_flow { get; set; }

    /// <summary>
    /// This is the amount of capital stock issued.
    /// </summary>
    [JsonPropertyName("issuance_of_capital_stock")]
    public float issuance_of_capital_stock { get; set; }

    /// <summary>
    /// This is the gross amount of bonds, notes and loan issued during the reporting period.
    /// </summary>
    [JsonPropertyName("issuance_of_debt")]
    public float issuance_of_debt { get; set; }

    /// <summary>
    /// This is the amount of cash received from the issuance of bonds and notes.
    /// </summary>
    [JsonPropertyName("long_term_debt_issuance")]
    public float long_term_debt_issuance { get; set; }

    /// <summary>
    /// This is the amount of cash paid to reduce the reported liability of bonds and loans.
    /// </summary>
    [JsonPropertyName("long_term_debt_payments")]
    public float long_term_debt_payments { get; set; }

    /// <summary>
    /// This is the net value of the company's business assets bought or sold during the reporting period.
    /// </summary>
    [JsonPropertyName("net_business_purchase_and_sale")]
    public float net_business_purchase_and_sale { get; set; }

    /// <summary>
    /// This is the amount of cash raised through the issuance of stock and the cash payments for stock repurchases during the reporting period.
    /// </summary>
    [JsonPropertyName("net_common_stock_issuance")]
    public float net_common_stock_issuance { get; set; }

    /// <summary>
    /// This is net income from the core day-to-day operations.
    /// </summary>
    [JsonPropertyName("net_income_from_continuing_operations")]
    public float net_income_from_continuing_operations { get; set; }

    /// <summary>
    /// This is the net amount of cash used or generated by the company when buying and selling investments.
    /// </summary>
    [JsonPropertyName("net_investment_purchase_and_sale")]
    public float net_investment_purchase_and_sale { get; set; }

    /// <summary>
    /// This is the net value of short and long-term notes and debt issued and/or financial obligations paid off during the reporting period.
    /// </summary>
    [JsonPropertyName("net_issuance_payments_of_debt")]
    public float net_issuance_payments_of_debt { get; set; }

    /// <summary>
    /// This is the amount of long-term debt issued and/or repaid during the reporting period.
    /// </summary>
    [JsonPropertyName("net_long_term_debt_issuance")]
    public float net_long_term_debt_issuance { get; set; }

    /// <summary>
    /// This is any additional financing activity that does not specifically fit into the listed categories.
    /// </summary>
    [JsonPropertyName("net_other_financing_charges")]
    public float net_other_financing_charges { get; set; }

    /// <summary>
    /// This is the net amount of capital investment used or generated by the company when buying and selling assets; such as equipment, business segments, land, structures, and intellectual property, among others.
    /// </summary>
    [JsonPropertyName("net_p_p_e_purchase_and_sale")]
    public float net_p_p_e_purchase_and_sale { get; set; }

    /// <summary>
    /// This is the amount of short-term debt issued and/or repaid during the reporting period.
    /// </summary>
    [JsonPropertyName("net_short_term_debt_issuance")]
    public float net_short_term_debt_issuance { get; set; }

    /// <summary>
    /// This key is read as int, so a JSON number with a fractional part, or one beyond 2147483647,
    /// makes deserialization throw instead of rounding or clamping. Unlike its neighbours, it has
    /// no summary describing its meaning.
    /// </summary>
    [JsonPropertyName("number_of_share_holders")]
    public int number_of_share_holders { get; set; }

    /// <summary>
    /// This is the amount of cash used by or generated from day-to-day business operations during the reporting period.
    /// </summary>
    [JsonPropertyName("operating_cash_flow")]
    public float operating_cash_flow { get; set; }

    /// <summary>
    /// This is the gain or loss from a company's operating activities.
    /// </summary>
    [JsonPropertyName("operating_gains_losses")]
    public float operating_gains_losses { get; set; }

    /// <summary>
    /// This is the date representing the end of the fiscal period reflected in this statement. For example, 2024-09-28 represents the period that ended September 28, 2024.
    /// </summary>
    [JsonPropertyName("period_ending_date")]
    public string period_ending_date { get; set; }

    /// <summary>
    /// This is the value of a business bought or acquired, one time, by the company during the reporting period.
    /// </summary>
    [JsonPropertyName("purchase_of_business")]
    public float purchase_of_business { get; set; }

    /// <summary>
    /// This is the value of a investment purchased by the company during the reporting period.
    /// </summary>
    [JsonPropertyName("purchase_of_investment")]
    public float purchase_of_investment { get; set; }

    /// <summary>
    /// This is any property, plant or equipment bought by the company during the reporting period.
    /// </summary>
    [JsonPropertyName("purchase_of_p_p_e")]
    public float purchase_of_p_p_e { get; set; }

    /// <summary>
    /// This is the amount of payments paid towards the reported liability of loans.
    /// </summary>
    [JsonPropertyName("repayment_of_debt")]
    public float repayment_of_debt { get; set; }

    /// <summary>
    /// This is the amount of cash paid to buy back the company's own shares of stock during the reporting period.
    /// </summary>
    [JsonPropertyName("repurchase_of_capital_stock")]
    public float repurchase_of_capital_stock { get; set; }

    /// <summary>
    /// This is the value of an investment sold by the company during the reporting period.
    /// </summary>
    [JsonPropertyName("sale_of_investment")]
    public float sale_of_investment { get; set; }

    /// <summary>
    /// This is the amount recorded by a company when an employee is given equity compensation; such as options, restricted shares and performance shares.
    /// </summary>
    [JsonPropertyName("stock_based_compensation")]
    public float stock_based_compensation { get; set; }

}
