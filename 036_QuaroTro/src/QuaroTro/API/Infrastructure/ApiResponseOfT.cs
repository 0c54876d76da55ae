/*
 * Extends that reply shape with a typed "result" value read from the same JSON object.
 */
using System.Text.Json.Serialization;

namespace QuaroTro.API.Infrastructure;

internal class ApiResponse<TResult> : ApiResponse
{
    [JsonPropertyName("result")]
    public TResult Result { get; set; }
}
