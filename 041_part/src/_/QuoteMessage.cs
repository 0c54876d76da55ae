using Newtonsoft.Json;
using System;

// ReSharper disable once IdentifierTypo
namespace 낣;

internal class QuoteMessage : HuobiQuoteBase
{
    private long timeStamp;
    private double askPrice;
    private double askSize;
    private double bidPrice;
    private double bidSize;

    /// <summary>
    /// Read from "quoteTime" rather than "ts", in milliseconds like the other messages.
    /// </summary>
    [JsonProperty("quoteTime")]
    public long TimeStamp
    {
        set => timeStamp = value;
        get => timeStamp;
    }

    public DateTime Time
    {
        get { return DateTimeOffset.FromUnixTimeMilliseconds(TimeStamp).UtcDateTime; }
    }

    /// <summary>
    /// 최저 매도 호가
    /// </summary>
    [JsonProperty("ask")]
    public double AskPrice
    {
        set => askPrice = value;
        get => askPrice;
    }

    /// <summary>
    /// 최저 매도 호가 수량 (계약수)
    /// </summary>
    [JsonProperty("askSize")]
    public double AskSize
    {
        set => askSize = value;
        get => askSize;
    }


    /// <summary>
    /// 최고 매수 호가
    /// </summary>
    [JsonProperty("bid")]
    public double BidPrice
    {
        set => bidPrice = value;
        get => bidPrice;
    }

    /// <summary>
    /// 최고 매수 호가 수량 (계약수)
    /// </summary>
    [JsonProperty("bidSize")]
    public double BidSize
    {
        set => bidSize = value;
        get => bidSize;
    }
}
