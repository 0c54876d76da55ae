using System.Text.Json.Serialization;
namespace 냶;
/// <summary>
/// 인증용 원시 json 파일 가공.
/// </summary>
internal class DeltaAuthPayload
{
    /// <summary>
    /// The JSON names are fixed by the exchange wire format; the signature is expected to cover the
    /// timestamp sent here.
    /// </summary>
    [JsonPropertyName("api-key")]
    public string ApiKey { get; set; }
    [JsonPropertyName("signature")]
    public string Sign { get; set; }
    [JsonPropertyName("timestamp")]
    public long Timestamp { get; set; }
}
