/*
 * Deserialized best bid and ask with their sizes and a millisecond Unix timestamp, which Time
 * turns into a UTC DateTime.
 */
using System;
using KuCoinVendor.Common;
using Newtonsoft.Json;

namespace KuCoinVendor.Spot;

class BestQuote : QuoteBase
{
    [JsonProperty("bestAsk")]
    public double? BestAsk { get; set; }

    [JsonProperty("bestAskSize")]
    public double? BestAskSize { get; set; }


    [JsonProperty("bestBid")]
    public double? BestBid { get; set; }

    [JsonProperty("bestBidSize")]
    public double? BestBidSize { get; set; }

    [JsonProperty("time")]
    internal long? TimeMs { get; set; }

    public DateTime Time
    {
        get
        {
            // A missing timestamp yields DateTime's default value rather than the Unix epoch.
            if (TimeMs == null)
                return default;

            return DateTimeOffset.FromUnixTimeMilliseconds(TimeMs.Value).UtcDateTime;
        }
    }
}
