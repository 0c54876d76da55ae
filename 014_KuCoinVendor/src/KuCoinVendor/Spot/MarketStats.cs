/*
 * Deserialized 24-hour market statistics for a spot symbol, with every numeric field nullable so
 * absent values stay null; Time converts the millisecond Unix timestamp to UTC.
 */
using System;
using KuCoinVendor.Common;
using Newtonsoft.Json;

namespace KuCoinVendor.Spot;

internal class MarketStats : DailyStatsBase
{
    [JsonProperty("datetime")]
    internal long? TimestampMs { get; set; }

    [JsonProperty("high")]
    public double? High24 { get; set; }


    [JsonProperty("low")]
    public double? Low24 { get; set; }


    [JsonProperty("changeRate")]
    public double? ChangePerc { get; set; }


    [JsonProperty("changePrice")]
    public double? ChangePrice { get; set; }

    [JsonProperty("vol")]
    public double? Volume { get; set; }

    [JsonProperty("volValue")]
    public double? VolumeVal { get; set; }

    [JsonProperty("lastTradedPrice")]
    public double? LastPrice { get; set; }

    public DateTime Time
    {
        // A null timestamp gives default(DateTime), while 0 gives the Unix epoch.
        get => TimestampMs.HasValue ? DateTimeOffset.FromUnixTimeMilliseconds(TimestampMs.Value).UtcDateTime : default;
    }
}
