/*
 * Wraps the "watchlist" value of a list response, read into a WatchList array through
 * SingleOrArrayConverter<WatchList>.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Watchlist;

public sealed class WatchLists
{
    [JsonPropertyName("watchlist")]
    [JsonConverter(typeof(SingleOrArrayConverter<WatchList>))]
    public WatchList[]? WatchList { get; set; }
}
