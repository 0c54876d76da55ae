/*
 * Maps one executed trade record from JSON. Prices, sizes and fees are nullable doubles, so absent
 * fields stay null rather than zero. Two raw JSON fields, type and orderType, feed a single
 * OrderType value. The raw createdAt millisecond count is exposed as a UTC DateTime.
 */
using System;
using Newtonsoft.Json;

namespace 납;

internal class Fill
{
    private string symbol;

    private string tradeId;

    private string orderId;

    private 냬.PositionSide? side;

    private double? price;

    private double? size;

    private double? feeRate;

    private string feeCurrency;

    private string liquidity;

    private double? fee;

    [JsonProperty("symbol")]
    public string Symbol
    {
        get
        {
            return symbol;
        }
        set
        {
            symbol = value;
        }
    }

    [JsonProperty("tradeId")]
    public string TradeId
    {
        get
        {
            return tradeId;
        }
        set
        {
            tradeId = value;
        }
    }

    [JsonProperty("orderId")]
    public string OrderId
    {
        get
        {
            return orderId;
        }
        set
        {
            orderId = value;
        }
    }

    [JsonProperty("side")]
    public 냬.PositionSide? Side
    {
        get
        {
            return side;
        }
        set
        {
            side = value;
        }
    }

    [JsonProperty("price")]
    public double? Price
    {
        get
        {
            return price;
        }
        set
        {
            price = value;
        }
    }

    [JsonProperty("size")]
    public double? Size
    {
        get
        {
            return size;
        }
        set
        {
            size = value;
        }
    }

    [JsonProperty("feeRate")]
    public double? FeeRate
    {
        get
        {
            return feeRate;
        }
        set
        {
            feeRate = value;
        }
    }

    [JsonProperty("feeCurrency")]
    public string FeeCurrency
    {
        get
        {
            return feeCurrency;
        }
        set
        {
            feeCurrency = value;
        }
    }

    [JsonProperty("liquidity")]
    public string Liquidity
    {
        get
        {
            return liquidity;
        }
        set
        {
            liquidity = value;
        }
    }

    [JsonProperty("fee")]
    public double? Fee
    {
        get
        {
            return fee;
        }
        set
        {
            fee = value;
        }
    }

    /// <summary>
    /// Raw type field, which OrderType reads first.
    /// </summary>
    [JsonProperty("type")]
    internal 냬.냬냺? 냒냸;

    /// <summary>
    /// Fallback that OrderType reads only when type was missing or null.
    /// </summary>
    [JsonProperty("orderType")]
    internal 냬.냬냺? 냒낸;

    /// <summary>
    /// Milliseconds since the Unix epoch, nullable so that a missing stamp can be told apart from a
    /// real one.
    /// </summary>
    [JsonProperty("createdAt")]
    internal long? 냒낦;

    /// <summary>
    /// Returns 냒냸 when it has a value, else 냒낸; the result is null only if both are null.
    /// </summary>
    public 냬.냬냺? OrderType
    {
        get
        {
            return 냒냸 ?? 냒낸;
        }
    }

    /// <summary>
    /// Example: 냒낦 = 1500 gives a UTC time 1.5 seconds after the Unix epoch. A missing value yields
    /// default(DateTime), which is DateTime.MinValue.
    /// </summary>
    public DateTime CreatedAt
    {
        get
        {
            if (냒낦.HasValue)
            {
                return DateTimeOffset.FromUnixTimeMilliseconds(냒낦.Value).UtcDateTime;
            }

            return default(DateTime);
        }
    }
}
