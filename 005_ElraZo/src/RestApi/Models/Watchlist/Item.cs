/*
 * JSON model for one watchlist entry, mapping the "symbol" and "id" properties.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Watchlist;

public sealed class Item
{
    [JsonPropertyName("symbol")]
    public string? Symbol { get; set; }
    [JsonPropertyName("id")]
    public string? Id { get; set; }
}
