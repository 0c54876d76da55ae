using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Models;

/// <summary>
/// A trading account of the gateway (Account/search and the user hub's GatewayUserAccount). Written from
/// ProjectXVendor's callers.
/// </summary>
internal class ProjectXAccount
{
    [JsonProperty("id")]
    public int Id { get; set; }

    [JsonProperty("name")]
    public string Name { get; set; }

    [JsonProperty("balance")]
    public double Balance { get; set; }

    [JsonProperty("canTrade")]
    public bool CanTrade { get; set; }

    [JsonProperty("isVisible")]
    public bool IsVisible { get; set; }
}
