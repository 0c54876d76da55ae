/*
 * Top-level JSON wrapper whose "watchlist" property holds a single WatchList.
 */
using System.Text.Json.Serialization;

namespace ElraZo.RestApi.Models.Watchlist;

public sealed class WatchListRootObject
{
    [JsonPropertyName("watchlist")]
    public WatchList? WatchList { get; set; }
}
