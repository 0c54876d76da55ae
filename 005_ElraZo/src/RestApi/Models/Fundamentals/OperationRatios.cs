/*
 * Holds one set of operation ratios for a company, read from JSON by System.Text.Json. Each
 * property carries a JsonPropertyName, so the JSON key comes from the attribute and not from the
 * C# name, and a rename of the property keeps the mapping. Identifying and period fields stay
 * strings, while every ratio is a float that keeps 0 when its key is missing.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals
{
    public class OperationRatios
    {
        public OperationRatios()
        {
        }

        /// <summary>
        /// CompanyId is the one property with a PascalCase name, and its key is still company_id
        /// through the attribute.
        /// </summary>
        [JsonPropertyName("company_id")]
        public string CompanyId { get; set; }

        /// <summary>
        /// Dates are kept as the strings sent, so no date format is checked or parsed here.
        /// </summary>
        [JsonPropertyName("as_of_date")]
        public string as_of_date { get; set; }

        [JsonPropertyName("fiscal_year_end")]
        public string fiscal_year_end { get; set; }

        [JsonPropertyName("period")]
        public string period { get; set; }

        /// <summary>
        /// Period and report type are free strings, and this class enforces no set of allowed
        /// values.
        /// </summary>
        [JsonPropertyName("report_type")]
        public string report_type { get; set; }

        /// <summary>
        /// Ratios are single-precision floats with about seven significant digits, so 0.123456789
        /// read from JSON is held as about 0.12345679.
        /// </summary>
        [JsonPropertyName("assets_turnover")]
        public float assets_turnover { get; set; }

        [JsonPropertyName("cap_ex_sales_ratio")]
        public float cap_ex_sales_ratio { get; set; }

        [JsonPropertyName("capital_expenditureto_e_b_i_t_d_a")]
        public float capital_expenditureto_e_b_i_t_d_a { get; set; }

        [JsonPropertyName("cash_conversion_cycle")]
        public float cash_conversion_cycle { get; set; }

        [JsonPropertyName("days_in_inventory")]
        public float days_in_inventory { get; set; }

        [JsonPropertyName("days_in_payment")]
        public float days_in_payment { get; set; }

        [JsonPropertyName("days_in_sales")]
        public float days_in_sales { get; set; }

        [JsonPropertyName("e_b_i_t_d_a_margin")]
        public float e_b_i_t_d_a_margin { get; set; }

        [JsonPropertyName("e_b_i_t_margin")]
        public float e_b_i_t_margin { get; set; }

        [JsonPropertyName("f_c_f_net_income_ratio")]
        public float f_c_f_net_income_ratio { get; set; }

        [JsonPropertyName("f_c_f_sales_ratio")]
        public float f_c_f_sales_ratio { get; set; }

        [JsonPropertyName("f_c_fto_c_f_o")]
        public float f_c_fto_c_f_o { get; set; }

        /// <summary>
        /// The key is matched as spelled in the attribute, and changing that string changes which
        /// JSON key fills this property.
        /// </summary>
        [JsonPropertyName("fix_assets_turonver")]
        public float fix_assets_turonver { get; set; }

        [JsonPropertyName("gross_margin")]
        public float gross_margin { get; set; }

        [JsonPropertyName("interest_coverage")]
        public float interest_coverage { get; set; }

        [JsonPropertyName("inventory_turnover")]
        public float inventory_turnover { get; set; }

        [JsonPropertyName("net_incomes_per_employee")]
        public float net_incomes_per_employee { get; set; }

        [JsonPropertyName("net_margin")]
        public float net_margin { get; set; }

        [JsonPropertyName("normalized_net_profit_margin")]
        public float normalized_net_profit_margin { get; set; }

        [JsonPropertyName("normalized_r_o_i_c")]
        public float normalized_r_o_i_c { get; set; }

        [JsonPropertyName("operation_margin")]
        public float operation_margin { get; set; }

        [JsonPropertyName("payment_turnover")]
        public float payment_turnover { get; set; }

        [JsonPropertyName("pretax_margin")]
        public float pretax_margin { get; set; }

        [JsonPropertyName("receivable_turnover")]
        public float receivable_turnover { get; set; }

        [JsonPropertyName("r_o_a")]
        public float r_o_a { get; set; }

        [JsonPropertyName("r_o_e")]
        public float r_o_e { get; set; }

        [JsonPropertyName("r_o_i_c")]
        public float r_o_i_c { get; set; }

        [JsonPropertyName("sales_per_employee")]
        public float sales_per_employee { get; set; }

        [JsonPropertyName("tax_rate")]
        public float tax_rate { get; set; }

        /// <summary>
        /// As with every ratio, a value of 0 here cannot be told apart from a key that was absent.
        /// </summary>
        [JsonPropertyName("working_capital_turnover_ratio")]
        public float working_capital_turnover_ratio { get; set; }
    }
}
