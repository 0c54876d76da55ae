/*
 * Holds a stream reply's "action", "ch", "message" and "code" fields; "ch" lands in Channel and
 * "message" in ErrorMessage.
 */
#nullable  enable

using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;

namespace 낰;

class HuobiStreamActionResponse
{
    #region Properties & indexers

    [JsonProperty("action")]
    public string? Action { get; set; }

    [JsonProperty("ch")]
    public string? Channel { get; set; }

    [JsonProperty("message")]
    public string? ErrorMessage { get; set; }

    [JsonProperty("code")]
    public int Code { get; set; }

    /// <summary>
    /// Only code 200 counts as success, so a reply without "code" keeps 0 and reads as a failure.
    /// </summary>
    public bool IsSuccess => Code == 200;

    #endregion
}
