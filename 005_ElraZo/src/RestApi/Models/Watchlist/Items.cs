/*
 * Holds a watchlist's entries and reads the JSON "item" value through SingleOrArrayConverter<Item>
 * rather than the default array handling.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Watchlist;

public sealed class Items
{
    [JsonPropertyName("item")]
    [JsonConverter(typeof(SingleOrArrayConverter<Item>))]
    public Item[]? Item { get; set; }
}
