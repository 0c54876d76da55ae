/*
 * Top-level JSON wrapper whose "watchlists" property holds the WatchLists container.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Watchlist;

public sealed class WatchListsRootObject
{
    [JsonPropertyName("watchlists")]
    public WatchLists? WatchLists { get; set; }
}
