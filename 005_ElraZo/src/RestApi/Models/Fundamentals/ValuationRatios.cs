/*
 * Holds one record of valuation figures for a share class, filled by System.Text.Json from a JSON
 * object and written back out the same way. Each public property carries a JsonPropertyName
 * attribute, so the JSON key comes from the attribute string rather than from the C# name. The
 * class has no methods, constructor logic or validation, so any checks or unit conversions must
 * happen in the code that reads these values.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals;

/// <summary>
/// The class has a public parameterless constructor and public setters, which System.Text.Json
/// needs to create it and fill it; adding a required constructor parameter or making setters
/// private would stop the default deserializer from populating it.
/// </summary>
public class ValuationRatios
{
    /// <summary>
    /// The two identifier strings and forward_calculation_style stay null when their keys are
    /// absent, so callers that use them should check for null first.
    /// </summary>
    [JsonPropertyName("share_class_id")]
    public string share_class_id { get; set; }
    
    /// <summary>
    /// The date is kept as the raw JSON string and is never parsed here, so its format is whatever
    /// the payload sends, and comparing or sorting by it works on text, not on dates.
    /// </summary>
    [JsonPropertyName("as_of_date")]
    public string as_of_date { get; set; }
    
    /// <summary>
    /// JSON keys are matched to the attribute string exactly and, by default, case-sensitively, so
    /// a payload key that differs only in case or underscores leaves this property unset.
    /// </summary>
    [JsonPropertyName("_1st_year_estimated_e_p_s_growth")]
    public float _1st_year_estimated_e_p_s_growth { get; set; }
    
    [JsonPropertyName("_2nd_year_estimated_e_p_s_growth")]
    public float _2nd_year_estimated_e_p_s_growth { get; set; }
    
    /// <summary>
    /// When a key is missing, a float keeps its default of 0, so a missing value looks the same as
    /// a real zero. A JSON null for any float property makes System.Text.Json throw a
    /// JsonException, because float is not nullable.
    /// </summary>
    [JsonPropertyName("_2_years_forward_earning_yield")]
    public float _2_years_forward_earning_yield { get; set; }
    
    [JsonPropertyName("_2_years_forward_p_e_ratio")]
    public float _2_years_forward_p_e_ratio { get; set; }
    
    [JsonPropertyName("_2_yrs_e_v_to_forward_e_b_i_t")]
    public float _2_yrs_e_v_to_forward_e_b_i_t { get; set; }
    
    [JsonPropertyName("_2_yrs_e_v_to_forward_e_b_i_t_d_a")]
    public float _2_yrs_e_v_to_forward_e_b_i_t_d_a { get; set; }
    
    [JsonPropertyName("book_value_per_share")]
    public float book_value_per_share { get; set; }
    
    [JsonPropertyName("book_value_yield")]
    public float book_value_yield { get; set; }
    
    [JsonPropertyName("buy_back_yield")]
    public float buy_back_yield { get; set; }
    
    /// <summary>
    /// Values are stored as single-precision float, which keeps about seven significant digits; for
    /// example, 123456789 read into a float becomes 123456792.
    /// </summary>
    [JsonPropertyName("c_a_p_e_ratio")]
    public float c_a_p_e_ratio { get; set; }
    
    [JsonPropertyName("cash_return")]
    public float cash_return { get; set; }
    
    [JsonPropertyName("c_f_o_per_share")]
    public float c_f_o_per_share { get; set; }
    
    [JsonPropertyName("c_f_yield")]
    public float c_f_yield { get; set; }
    
    [JsonPropertyName("dividend_rate")]
    public float dividend_rate { get; set; }
    
    [JsonPropertyName("dividend_yield")]
    public float dividend_yield { get; set; }
    
    /// <summary>
    /// By default a number sent as a quoted string, such as "3.2", is rejected rather than
    /// converted, unless the serializer options allow reading numbers from strings.
    /// </summary>
    [JsonPropertyName("div_yield5_year")]
    public float div_yield5_year { get; set; }
    
    [JsonPropertyName("earning_yield")]
    public float earning_yield { get; set; }
    
    /// <summary>
    /// The attribute strings use more than one pattern, e_vto here and e_v_to on the next property,
    /// and each one is matched exactly as written, so changing one to match the other would stop
    /// that field from binding.
    /// </summary>
    [JsonPropertyName("e_vto_e_b_i_t")]
    public float e_vto_e_b_i_t { get; set; }
    
    [JsonPropertyName("e_v_to_e_b_i_t_d_a")]
    public float e_v_to_e_b_i_t_d_a { get; set; }
    
    [JsonPropertyName("e_vto_f_c_f")]
    public float e_vto_f_c_f { get; set; }
    
    [JsonPropertyName("e_v_to_forward_e_b_i_t")]
    public float e_v_to_forward_e_b_i_t { get; set; }
    
    [JsonPropertyName("e_v_to_forward_e_b_i_t_d_a")]
    public float e_v_to_forward_e_b_i_t_d_a { get; set; }
    
    [JsonPropertyName("e_v_to_forward_revenue")]
    public float e_v_to_forward_revenue { get; set; }
    
    [JsonPropertyName("e_vto_pre_tax_income")]
    public float e_vto_pre_tax_income { get; set; }
    
    [JsonPropertyName("e_vto_revenue")]
    public float e_vto_revenue { get; set; }
    
    [JsonPropertyName("e_vto_total_assets")]
    public float e_vto_total_assets { get; set; }
    
    [JsonPropertyName("expected_dividend_growth_rate")]
    public float expected_dividend_growth_rate { get; set; }
    
    [JsonPropertyName("f_c_f_per_share")]
    public float f_c_f_per_share { get; set; }
    
    [JsonPropertyName("f_c_f_ratio")]
    public float f_c_f_ratio { get; set; }
    
    [JsonPropertyName("f_c_f_yield")]
    public float f_c_f_yield { get; set; }
    
    /// <summary>
    /// This is the only text value among the ratio fields. It is stored as given, and no code here
    /// reads it or changes any other field because of it.
    /// </summary>
    [JsonPropertyName("forward_calculation_style")]
    public string forward_calculation_style { get; set; }
    
    [JsonPropertyName("forward_dividend_yield")]
    public float forward_dividend_yield { get; set; }
    
    [JsonPropertyName("forward_earning_yield")]
    public float forward_earning_yield { get; set; }
    
    [JsonPropertyName("forward_p_e_ratio")]
    public float forward_p_e_ratio { get; set; }
    
    [JsonPropertyName("forward_r_o_a")]
    public float forward_r_o_a { get; set; }
    
    [JsonPropertyName("forward_r_o_e")]
    public float forward_r_o_e { get; set; }
    
    [JsonPropertyName("normalized_p_e_ratio")]
    public float normalized_p_e_ratio { get; set; }
    
    [JsonPropertyName("payout_ratio")]
    public float payout_ratio { get; set; }
    
    [JsonPropertyName("p_b_ratio")]
    public float p_b_ratio { get; set; }
    
    /// <summary>
    /// Renaming a C# property here is harmless for the wire format as long as the attribute string
    /// stays the same, because the attribute alone decides the JSON key.
    /// </summary>
    [JsonPropertyName("p_b_ratio10_year_growth")]
    public float p_b_ratio10_year_growth { get; set; }
    
    [JsonPropertyName("p_b_ratio3_yr_avg")]
    public float p_b_ratio3_yr_avg { get; set; }
    
    [JsonPropertyName("p_cash_ratio3_yr_avg")]
    public float p_cash_ratio3_yr_avg { get; set; }
    
    [JsonPropertyName("p_c_f_ratio")]
    public float p_c_f_ratio { get; set; }
    
    [JsonPropertyName("p_e_g_payback")]
    public float p_e_g_payback { get; set; }
    
    [JsonPropertyName("p_e_g_ratio")]
    public float p_e_g_ratio { get; set; }
    
    /// <summary>
    /// With "p_e_ratio": 12.5 in the payload this property becomes 12.5f; with the key omitted it
    /// stays 0.
    /// </summary>
    [JsonPropertyName("p_e_ratio")]
    public float p_e_ratio { get; set; }
    
    [JsonPropertyName("p_e_ratio10_year_average")]
    public float p_e_ratio10_year_average { get; set; }
    
    [JsonPropertyName("p_e_ratio10_year_growth")]
    public float p_e_ratio10_year_growth { get; set; }
    
    [JsonPropertyName("p_e_ratio10_year_high")]
    public float p_e_ratio10_year_high { get; set; }
    
    [JsonPropertyName("p_e_ratio10_year_low")]
    public float p_e_ratio10_year_low { get; set; }
    
    [JsonPropertyName("p_e_ratio1_year_average")]
    public float p_e_ratio1_year_average { get; set; }
    
    [JsonPropertyName("p_e_ratio1_year_high")]
    public float p_e_ratio1_year_high { get; set; }
    
    [JsonPropertyName("p_e_ratio1_year_low")]
    public float p_e_ratio1_year_low { get; set; }
    
    [JsonPropertyName("p_e_ratio3_yr_avg")]
    public float p_e_ratio3_yr_avg { get; set; }
    
    [JsonPropertyName("p_e_ratio5_year_average")]
    public float p_e_ratio5_year_average { get; set; }
    
    [JsonPropertyName("p_e_ratio5_year_high")]
    public float p_e_ratio5_year_high { get; set; }
    
    [JsonPropertyName("p_e_ratio5_year_low")]
    public float p_e_ratio5_year_low { get; set; }
    
    [JsonPropertyName("p_f_c_f_ratio10_year_growth")]
    public float p_f_c_f_ratio10_year_growth { get; set; }
    
    [JsonPropertyName("p_f_c_f_ratio3_yr_avg")]
    public float p_f_c_f_ratio3_yr_avg { get; set; }
    
    /// <summary>
    /// Keys that appear in the payload but match no attribute here are ignored by default, so
    /// adding a new figure means adding a property with a matching attribute string.
    /// </summary>
    [JsonPropertyName("price_change1_m")]
    public float price_change1_m { get; set; }
    
    [JsonPropertyName("priceto_cash_ratio")]
    public float priceto_cash_ratio { get; set; }
    
    [JsonPropertyName("priceto_e_b_i_t_d_a")]
    public float priceto_e_b_i_t_d_a { get; set; }
    
    [JsonPropertyName("p_s_ratio")]
    public float p_s_ratio { get; set; }
    
    [JsonPropertyName("p_s_ratio10_year_growth")]
    public float p_s_ratio10_year_growth { get; set; }
    
    [JsonPropertyName("p_s_ratio3_yr_avg")]
    public float p_s_ratio3_yr_avg { get; set; }
    
    /// <summary>
    /// This property and p_e_ratio5_year_average on the 5-year line above are separate keys and can
    /// hold different values; nothing here links one to the other.
    /// </summary>
    [JsonPropertyName("ratio_p_e5_year_average")]
    public float ratio_p_e5_year_average { get; set; }
    
    [JsonPropertyName("sales_per_share")]
    public float sales_per_share { get; set; }
    
    [JsonPropertyName("sales_yield")]
    public float sales_yield { get; set; }
    
    [JsonPropertyName("sustainable_growth_rate")]
    public float sustainable_growth_rate { get; set; }
    
    [JsonPropertyName("tangible_book_value_per_share")]
    public float tangible_book_value_per_share { get; set; }
    
    [JsonPropertyName("tangible_b_v_per_share3_yr_avg")]
    public float tangible_b_v_per_share3_yr_avg { get; set; }
    
    [JsonPropertyName("tangible_b_v_per_share5_yr_avg")]
    public float tangible_b_v_per_share5_yr_avg { get; set; }
    
    /// <summary>
    /// When an instance is serialized, every property is written out, zeros and nulls included,
    /// unless the serializer options set an ignore condition.
    /// </summary>
    [JsonPropertyName("total_asset_per_share")]
    public float total_asset_per_share { get; set; }

    
    /// <summary>
    /// Nothing in this class computes this value from the other fields; it is whatever number the
    /// source sent.
    /// </summary>
    [JsonPropertyName("total_yield")]
    public float total_yield { get; set; }

    
    [JsonPropertyName("working_capital_per_share")]
    public float working_capital_per_share { get; set; }
    
    [JsonPropertyName("working_capital_per_share3_yr_avg")]
    public float working_capital_per_share3_yr_avg { get; set; }
    
    /// <summary>
    /// The properties are written out in the order they are declared, so moving a property changes
    /// where its key appears in the serialized JSON, but not how the JSON is read.
    /// </summary>
    [JsonPropertyName("working_capital_per_share5_yr_avg")]
    public float working_capital_per_share5_yr_avg { get; set; }
}
