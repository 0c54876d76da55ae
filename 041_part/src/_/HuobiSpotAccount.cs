/*
 * Newtonsoft.Json maps the JSON fields "id", "type" and "state" onto these settable properties; Id
 * and Type may stay null.
 */
#nullable  enable

using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;

namespace 낰;

class HuobiSpotAccount
{
    #region Properties & indexers

    [JsonProperty("id")]
    public string? Id { get; set; }

    [JsonProperty("type")]
    public string? Type { get; set; }

    [JsonProperty("state")]
    public HoubiGlobalSpotAccountState State { get; set; }

    #endregion
}
