/*
 * Adds the typed "result" payload to the REST status envelope.
 */
using System.Text.Json.Serialization;

namespace BybitV5API.API.Responses
{
    public class BybitRestResponseWithResult<TResult> : BybitRestResponse
    {
        [JsonPropertyName("result")]
        public TResult Result { get; set; }
    }
}
