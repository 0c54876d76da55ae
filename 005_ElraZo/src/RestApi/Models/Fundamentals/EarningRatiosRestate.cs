/*
 * Holds one restated earnings-ratio record as System.Text.Json reads it, with each property bound
 * to its snake_case JSON key through JsonPropertyName. The identifying fields stay raw strings, so
 * dates, periods and report types are not parsed or checked here.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals
{
    public class EarningRatiosRestate
    {     
        [JsonPropertyName("share_class_id")]
        public string share_class_id { get; set; }

        [JsonPropertyName("as_of_date")]
        public string as_of_date { get; set; }

        [JsonPropertyName("fiscal_year_end")]
        public string fiscal_year_end { get; set; }

        [JsonPropertyName("period")]
        public string period { get; set; }

        [JsonPropertyName("report_type")]
        public string report_type { get; set; }

        /// <summary>
        /// These growth figures are non-nullable floats, so a missing key leaves 0, making absent
        /// growth look like zero growth, while a JSON null fails deserialization.
        /// </summary>
        [JsonPropertyName("diluted_cont_e_p_s_growth")]
        public float diluted_cont_e_p_s_growth { get; set; }

        [JsonPropertyName("diluted_e_p_s_growth")]
        public float diluted_e_p_s_growth { get; set; }

        [JsonPropertyName("d_p_s_growth")]
        public float d_p_s_growth { get; set; }

        [JsonPropertyName("normalized_basic_e_p_s_growth")]
        public float normalized_basic_e_p_s_growth { get; set; }

        [JsonPropertyName("normalized_diluted_e_p_s_growth")]
        public float normalized_diluted_e_p_s_growth { get; set; }
    }
}
