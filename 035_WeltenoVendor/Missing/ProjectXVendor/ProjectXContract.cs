using Newtonsoft.Json;

namespace ProjectXVendor.API.REST.Models;

/// <summary>
/// A futures contract of the gateway's contract search and lookup (Contract/search, Contract/searchById); it becomes a
/// symbol. Written from ProjectXVendor's and ProjectXClient's callers.
/// </summary>
public class ProjectXContract
{
    [JsonProperty("id")]
    public string Id { get; set; }

    [JsonProperty("name")]
    public string Name { get; set; }

    [JsonProperty("description")]
    public string Description { get; set; }

    [JsonProperty("tickSize")]
    public double TickSize { get; set; }

    [JsonProperty("tickValue")]
    public double TickValue { get; set; }

    [JsonProperty("activeContract")]
    public bool ActiveContract { get; set; }
}
