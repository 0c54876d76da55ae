/*
 * JSON model for one watchlist: its name, id and public_id, plus an Items wrapper that holds the
 * entries read from "items".
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Watchlist;

public sealed class WatchList
{
    [JsonPropertyName("name")]
    public string? Name { get; set; }
    [JsonPropertyName("id")]
    public string? Id { get; set; }
    [JsonPropertyName("public_id")]
    public string? PublicId { get; set; }
    [JsonPropertyName("items")]
    public Items? Items { get; set; }
}
