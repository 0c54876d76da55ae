/*
 * Represents a stop order read from JSON as an OrderRequestBase. It maps orderId, orderType,
 * orderPrice and createdAt onto the shared OrderId, OrderType, Price and CreatedAt members, and
 * always reports itself as a stop order. The textual orderType is reduced to one of two type
 * values.
 */
using System;
using Newtonsoft.Json;
using 냬;

namespace 납;

internal class StopOrderInfo : global::KuCoinVendor.Api.OrderRequestBase
{
    [JsonProperty("orderId")]
    internal string 냾낽;

    [JsonProperty("orderType")]
    internal string 냾냵;

    [JsonProperty("orderPrice")]
    internal double? 냾냚;

    private string stop;

    private double? stopPrice;

    private bool triggerSuccess;

    private 냬넆 type;

    [JsonProperty("createdAt")]
    internal long? 냾냪;

    internal override string OrderId
    {
        get
        {
            return 냾낽;
        }
    }

    internal override 냬냨 OrderType
    {
        get
        {
            // Only an exact, case-sensitive match with the string from a.ai.낒냕() yields 냃냋;
            // anything else, including null, yields 냃낟.
            if (!(냾냵 == a.ai.낒냕()))
            {
                return 냬냨.냃낟;
            }

            return 냬냨.냃냋;
        }
    }

    /// <summary>
    /// Returns the raw orderPrice value, which is null when absent.
    /// </summary>
    public override double? Price
    {
        get
        {
            return 냾냚;
        }
    }

    [JsonProperty("stop")]
    public string Stop
    {
        get
        {
            return stop;
        }
        set
        {
            stop = value;
        }
    }

    [JsonProperty("stopPrice")]
    public double? StopPrice
    {
        get
        {
            return stopPrice;
        }
        set
        {
            stopPrice = value;
        }
    }

    [JsonProperty("triggerSuccess")]
    public bool TriggerSuccess
    {
        get
        {
            return triggerSuccess;
        }
        set
        {
            triggerSuccess = value;
        }
    }

    [JsonProperty("type")]
    public 냬넆 Type
    {
        get
        {
            return type;
        }
        set
        {
            type = value;
        }
    }

    /// <summary>
    /// Same millisecond-to-UTC conversion as the other replies; a missing createdAt gives
    /// DateTime.MinValue.
    /// </summary>
    public DateTime CreatedAt
    {
        get
        {
            if (냾냪.HasValue)
            {
                return DateTimeOffset.FromUnixTimeMilliseconds(냾냪.Value).UtcDateTime;
            }

            return default(DateTime);
        }
    }

    internal override bool IsStopOrder
    {
        get
        {
            return true;
        }
    }
}
