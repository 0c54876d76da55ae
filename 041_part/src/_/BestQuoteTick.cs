/*
 * Maps a best-quote JSON tick whose ask and bid arrive as arrays, reading the price at index 0 and
 * the size at index 1, and converts the millisecond timestamp to UTC.
 */
#nullable disable
#pragma warning disable 1591

using Newtonsoft.Json;
using System;

namespace 낣;

internal class BestQuoteTick : HuobiQuoteBase
{
    private long timeStamp;

    /// <summary>
    /// This is in milliseconds.
    /// </summary>
    [JsonProperty("ts")]
    public long TimeStamp
    {
        get { return timeStamp; }
        set { timeStamp = value; }
    }

    public DateTime Time
    {
        get { return DateTimeOffset.FromUnixTimeMilliseconds(TimeStamp).UtcDateTime; }
    }

    /// <summary>
    /// Starts empty so the accessors below return 0 rather than throwing when the field is missing
    /// from the JSON.
    /// </summary>
    [JsonProperty("ask")]
    public double[] Ask = new double[] { };

    [JsonProperty("bid")]
    public double[] Bid = new double[] { };

    public double AskPrice
    {
        get
        {
            if (Ask.Length == 0)
                return 0;

            return Ask[0];
        }
    }

    public double AskSize
    {
        get
        {
            // Size needs at least two elements, so a one-element array [100.5] gives price 100.5
            // but size 0.
            if (Ask.Length <= 1)
                return 0;

            return Ask[1];
        }
    }

    public double BidPrice
    {
        get
        {
            if (Bid.Length == 0)
                return 0;

            return Bid[0];
        }
    }

    public double BidSize
    {
        get
        {
            if (Bid.Length <= 1)
                return 0;

            return Bid[1];
        }
    }
}
