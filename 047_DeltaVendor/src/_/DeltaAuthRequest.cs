/*
 * Extends DeltaWebSocketRequest with a DeltaAuthPayload under JSON key "payload"; the constructor
 * fixes its RequestType.
 */
using DeltaVendor.API.Requests;
using System.Text.Json.Serialization;
namespace 냎;

internal class DeltaAuthRequest : DeltaWebSocketRequest
{
    [JsonPropertyName("payload")]
    public 냶.DeltaAuthPayload Payload { get; set; }
    public DeltaAuthRequest()
    {
        RequestType = a.x.낒넃();
    }
}
