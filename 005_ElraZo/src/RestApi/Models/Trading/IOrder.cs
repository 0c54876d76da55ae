/*
 * Order contract whose status string serializes under the JSON key "status".
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Trading
{
    public interface IOrder
    {
        [JsonPropertyName("status")]
        public string Status { get; set; }
    }
}
