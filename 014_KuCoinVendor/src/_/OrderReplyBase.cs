/*
 * Base for order replies read from JSON. It maps the raw id, type and createdAt fields onto the
 * OrderId, OrderType and CreatedAt members, and carries stop, time-in-force and display flags.
 * Derived classes must supply IsFilled and may refine IsCancelled, which by default just echoes
 * cancelExist. A reply counts as a stop order whenever its stop field is non-empty.
 */
using System;
using Newtonsoft.Json;
using 냬;

namespace 납;

internal abstract class OrderReplyBase : global::KuCoinVendor.Api.OrderRequestBase
{
    /// <summary>
    /// Raw id field, surfaced through the OrderId override.
    /// </summary>
    [JsonProperty("id")]
    internal string 냾냟;

    [JsonProperty("type")]
    internal 냬냨 냾넑;

    private string stp;

    private string stop;

    private double? stopPrice;

    private 냬냉? timeInForce;

    private bool isPostOnly;

    private bool isIceberg;

    private bool isHidden;

    private double? visibleSize;

    private bool isCancelExist;

    /// <summary>
    /// Creation time in Unix milliseconds; null when the reply omits it.
    /// </summary>
    [JsonProperty("createdAt")]
    internal long? 냾낻;

    public abstract bool IsFilled { get; }

    internal override string OrderId
    {
        get
        {
            return 냾냟;
        }
    }

    internal override 냬냨 OrderType
    {
        get
        {
            return 냾넑;
        }
    }

    [JsonProperty("stp")]
    public string Stp
    {
        get
        {
            return stp;
        }
        set
        {
            stp = value;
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

    [JsonProperty("timeInForce")]
    public 냬냉? TimeInForce
    {
        get
        {
            return timeInForce;
        }
        set
        {
            timeInForce = value;
        }
    }

    [JsonProperty("postOnly")]
    public bool IsPostOnly
    {
        get
        {
            return isPostOnly;
        }
        set
        {
            isPostOnly = value;
        }
    }

    [JsonProperty("iceberg")]
    public bool IsIceberg
    {
        get
        {
            return isIceberg;
        }
        set
        {
            isIceberg = value;
        }
    }

    [JsonProperty("hidden")]
    public bool IsHidden
    {
        get
        {
            return isHidden;
        }
        set
        {
            isHidden = value;
        }
    }

    [JsonProperty("visibleSize")]
    public double? VisibleSize
    {
        get
        {
            return visibleSize;
        }
        set
        {
            visibleSize = value;
        }
    }

    /// <summary>
    /// Any non-empty stop value, whatever its content, marks the order as a stop order; null and
    /// empty do not.
    /// </summary>
    internal override bool IsStopOrder
    {
        get
        {
            return !string.IsNullOrEmpty(Stop);
        }
    }

    [JsonProperty("cancelExist")]
    public bool IsCancelExist
    {
        get
        {
            return isCancelExist;
        }
        set
        {
            isCancelExist = value;
        }
    }

    /// <summary>
    /// Virtual so that subclasses can add other cancel signals; the base only reports the
    /// cancelExist flag.
    /// </summary>
    public virtual bool IsCancelled
    {
        get
        {
            return IsCancelExist;
        }
    }

    /// <summary>
    /// Converts 냾낻 from milliseconds to UTC: for example, 60000 gives one minute after the Unix
    /// epoch. Missing input gives DateTime.MinValue.
    /// </summary>
    public DateTime CreatedAt
    {
        get
        {
            if (냾낻.HasValue)
            {
                return DateTimeOffset.FromUnixTimeMilliseconds(냾낻.Value).UtcDateTime;
            }

            return default(DateTime);
        }
    }
}
