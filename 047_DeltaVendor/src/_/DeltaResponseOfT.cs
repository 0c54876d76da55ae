/*
 * Extends the base reply with a typed "result" value and its paging "meta" fields.
 */
using System.Text.Json.Serialization;
namespace 냎;

internal class DeltaResponse<TResult> : 냶.DeltaResponse
{
    [JsonPropertyName("result")]
    public TResult Result { get; set; }
    [JsonPropertyName("meta")]
    public 냶.DeltaResponseMeta Meta { get; set; }
}
