/*
 * Holds one alpha and beta record read from JSON by System.Text.Json. Each JsonPropertyName maps a
 * snake_case key to the property of the same name. A key missing from the payload leaves its
 * default, 0 for the floats and null for the strings.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Fundamentals
{
    /// <summary>
    /// AlphaBeta class
    /// </summary>
    public class AlphaBeta
    {
        /// <summary>
        /// AlphaBeta constructor
        /// </summary>
        public AlphaBeta()
        {
        }

        /// <summary>
        /// The identifier, date and period stay strings, so nothing here parses or checks them.
        /// </summary>
        [JsonPropertyName("share_class_id")]
        public string share_class_id { get; set; }

        [JsonPropertyName("as_of_date")]
        public string as_of_date { get; set; }

        [JsonPropertyName("period")]
        public string period { get; set; }

        [JsonPropertyName("alpha")]
        public float alpha { get; set; }

        [JsonPropertyName("beta")]
        public float beta { get; set; }

        [JsonPropertyName("non_div_alpha")]
        public float non_div_alpha { get; set; }

        [JsonPropertyName("non_div_beta")]
        public float non_div_beta { get; set; }

        [JsonPropertyName("non_div_r_square")]
        public float non_div_r_square { get; set; }

        [JsonPropertyName("r_square")]
        public float r_square { get; set; }
    }
}
