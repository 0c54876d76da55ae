/*
 * Holds paging fields read from JSON: the "before" and "after" strings, the page limit and the
 * total count.
 */
using System.Text.Json.Serialization;
namespace 냶;

internal class DeltaResponseMeta
{
    [JsonPropertyName("before")]
    public string Before { get; set; }
    [JsonPropertyName("after")]
    public string After { get; set; }
    [JsonPropertyName("limit")]
    public int Limit { get; set; }
    [JsonPropertyName("total_count")]
    public int Total { get; set; }
}
