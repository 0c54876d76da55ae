/*
 * Holds one balance-sheet record as read from or written to JSON with System.Text.Json. Each
 * public property maps to one snake_case key through its JsonPropertyName attribute, so the C#
 * name and the wire name stay in step only through that attribute string. The class has no
 * constructor, methods or validation: the serializer fills the settable properties directly, and
 * no member derives or cross-checks one figure from another. A key absent from the payload leaves
 * the property at its default: null for strings, 0 for numbers and false for the flag.
 */
namespace ElraZo.RestApi.Models.Fundamentals
{
    /// <summary>
    /// Plain data carrier with a public parameterless constructor and public setters, which is what
    /// System.Text.Json needs to create and populate it during deserialization. Properties are
    /// independent; setting one never changes another.
    /// </summary>
    public class BalanceSheet
    {
        /// <summary>
        /// The attribute string, not the property name, is the JSON key used both when reading and
        /// when writing. Editing the attribute text changes the wire format. Unless the serializer
        /// options relax case sensitivity, a key differing only in case is not matched and this
        /// property stays null.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("currency_id")]
        public string currency_id { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("fiscal_year_end")]
        public string fiscal_year_end { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("period")]
        public string period { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("report_type")]
        public string report_type { get; set; }
        /// <summary>
        /// Identifier and label fields are kept as raw strings, so any text the source sends is
        /// accepted unchanged. An explicit JSON null or a missing key both leave null here.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("accession_number")]
        public string accession_number { get; set; }
        /// <summary>
        /// Monetary figures use float, which holds about seven significant digits. A value of
        /// 123456789 in the JSON is stored as 123456792, so large amounts are rounded on read and
        /// the rounded value is written back on serialization. Because float is a non-nullable
        /// value type, an explicit JSON null for this key makes deserialization throw, while an
        /// absent key leaves 0. By default a quoted number such as "42" is also rejected unless the
        /// options allow reading numbers from strings.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("accounts_payable")]
        public float accounts_payable { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("accounts_receivable")]
        public float accounts_receivable { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("accumulated_depreciation")]
        public float accumulated_depreciation { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("allowance_for_doubtful_accounts_receivable")]
        public float allowance_for_doubtful_accounts_receivable { get; set; }
        /// <summary>
        /// Date-like fields are strings and are never parsed here, so no date format is enforced
        /// and callers must parse them themselves. Comparing two of these values as strings orders
        /// them by text, not by date.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("b_s_file_date")]
        public string b_s_file_date { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("capital_stock")]
        public float capital_stock { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("cash_and_cash_equivalents")]
        public float cash_and_cash_equivalents { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("cash_cash_equivalents_and_marketable_securities")]
        public float cash_cash_equivalents_and_marketable_securities { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("common_stock")]
        public float common_stock { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("common_stock_equity")]
        public float common_stock_equity { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("current_assets")]
        public float current_assets { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("current_debt")]
        public float current_debt { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("current_debt_and_capital_lease_obligation")]
        public float current_debt_and_capital_lease_obligation { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("current_deferred_liabilities")]
        public float current_deferred_liabilities { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("current_deferred_revenue")]
        public float current_deferred_revenue { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("current_liabilities")]
        public float current_liabilities { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("file_date")]
        public string file_date { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("finished_goods")]
        public float finished_goods { get; set; }
        /// <summary>
        /// This flag accepts only the JSON literals true and false by default. A quoted "true", a
        /// number, or an explicit null causes deserialization to fail, and a missing key reads as
        /// false.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("fiscal_year_end_change")]
        public bool fiscal_year_end_change { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("form_type")]
        public string form_type { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("gains_losses_not_affecting_retained_earnings")]
        public float gains_losses_not_affecting_retained_earnings { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("goodwill")]
        public float goodwill { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("goodwill_and_other_intangible_assets")]
        public float goodwill_and_other_intangible_assets { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("gross_accounts_receivable")]
        public float gross_accounts_receivable { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("gross_p_p_e")]
        public float gross_p_p_e { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("income_tax_payable")]
        public float income_tax_payable { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("inventory")]
        public float inventory { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("invested_capital")]
        public float invested_capital { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("investments_and_advances")]
        public float investments_and_advances { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("long_term_debt")]
        public float long_term_debt { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("long_term_debt_and_capital_lease_obligation")]
        public float long_term_debt_and_capital_lease_obligation { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("long_term_investments")]
        public float long_term_investments { get; set; }
        /// <summary>
        /// Aggregate figures such as this one are stored exactly as received and are not computed
        /// from the component fields, so the record can hold a value that disagrees with its parts.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("net_debt")]
        public float net_debt { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("net_p_p_e")]
        public float net_p_p_e { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("net_tangible_assets")]
        public float net_tangible_assets { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("non_current_deferred_liabilities")]
        public float non_current_deferred_liabilities { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("non_current_deferred_revenue")]
        public float non_current_deferred_revenue { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("non_current_deferred_taxes_liabilities")]
        public float non_current_deferred_taxes_liabilities { get; set; }
        /// <summary>
        /// The only int property. Deserialization fails for a fractional value such as 12.5, for a
        /// number beyond the int range, and for an explicit null. A missing key gives 0, which
        /// cannot be told apart from a real zero.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("number_of_share_holders")]
        public int number_of_share_holders { get; set; }
        /// <summary>
        /// Share counts are floats, so whole numbers above 16777216 are no longer exact. For
        /// example, 16777217 is stored as 16777216, which matters if these counts are compared or
        /// multiplied.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("ordinary_shares_number")]
        public float ordinary_shares_number { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("other_current_assets")]
        public float other_current_assets { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("other_current_liabilities")]
        public float other_current_liabilities { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("other_intangible_assets")]
        public float other_intangible_assets { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("other_non_current_assets")]
        public float other_non_current_assets { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("other_non_current_liabilities")]
        public float other_non_current_liabilities { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("other_short_term_investments")]
        public float other_short_term_investments { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("payables")]
        public float payables { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("payables_and_accrued_expenses")]
        public float payables_and_accrued_expenses { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("pensionand_other_post_retirement_benefit_plans_current")]
        public float pensionand_other_post_retirement_benefit_plans_current { get; set; }
        /// <summary>
        /// Kept as text like the other dates. Any ordering or grouping of records by period must
        /// parse this value first.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("period_ending_date")]
        public string period_ending_date { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("raw_materials")]
        public float raw_materials { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("receivables")]
        public float receivables { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("retained_earnings")]
        public float retained_earnings { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("share_issued")]
        public float share_issued { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("stockholders_equity")]
        public float stockholders_equity { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("tangible_book_value")]
        public float tangible_book_value { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_assets")]
        public float total_assets { get; set; }
        /// <summary>
        /// Totals such as capitalization, debt and equity come straight from the payload. Nothing
        /// here checks them against the figures they summarize, so a consumer that needs
        /// consistency has to check it explicitly.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("total_capitalization")]
        public float total_capitalization { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_debt")]
        public float total_debt { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_equity")]
        public float total_equity { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_equity_gross_minority_interest")]
        public float total_equity_gross_minority_interest { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_liabilities_net_minority_interest")]
        public float total_liabilities_net_minority_interest { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_non_current_assets")]
        public float total_non_current_assets { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_non_current_liabilities_net_minority_interest")]
        public float total_non_current_liabilities_net_minority_interest { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("total_tax_payable")]
        public float total_tax_payable { get; set; }
        [System.Text.Json.Serialization.JsonPropertyName("tradeand_other_payables_non_current")]
        public float tradeand_other_payables_non_current { get; set; }
        /// <summary>
        /// Stored as received rather than derived from current_assets and current_liabilities.
        /// Changing either of those properties after deserialization leaves this value unchanged.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("working_capital")]
        public float working_capital { get; set; }
        /// <summary>
        /// The last mapped key. To add a field, declare another property with its own
        /// JsonPropertyName string. Use a non-nullable type only if the payload never sends null
        /// for that key; otherwise deserialization throws.
        /// </summary>
        [System.Text.Json.Serialization.JsonPropertyName("work_in_process")]
        public float work_in_process { get; set; }
    }
}
