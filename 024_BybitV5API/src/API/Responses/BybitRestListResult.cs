/*
 * Maps the "list" array found inside Bybit REST result objects.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    public class BybitRestListResult<TResult>
    {
        [JsonPropertyName("list")]
        public TResult[] List { get; set; }
    }
}
