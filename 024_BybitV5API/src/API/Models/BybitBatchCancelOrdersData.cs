/*
 * Body for a batch cancel: a category and the orders to cancel, both meant to be set through init
 * because they default to null.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Models
{
    public class BybitBatchCancelOrdersData
    {
        [JsonPropertyName("category")]
        public string Category { get; init; } = null!;

        [JsonPropertyName("request")]
        public BybitOrderInfo[] Request { get; init; } = null!;
    }
}
