using System;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// Futures order as returned by the exchange; raw Unix-second times stay private and are exposed as
/// UTC DateTime values.
/// </summary>
class GateIOFuturesOrder : GateIOOrderBase, IGateIOOrder
{
    [JsonProperty("id")]
    public string Id { get; set; }

    /// <summary>
    /// The user who created the order
    /// </summary>
    [JsonProperty("user")]
    public int User { get; set; }

    /// <summary>
    /// Newtonsoft fills this private property because it carries JsonProperty; the value is Unix
    /// seconds.
    /// </summary>
    [JsonProperty("create_time")]
    private long createTime { get; set; }

    /// <summary>
    /// Nullable so a null or absent finish_time on an open order stays null; FinishTime maps that
    /// case to default.
    /// </summary>
    [JsonProperty("finish_time")]
    private long? finishTime { get; set; }

    /// <summary>
    /// Order status update, can be:
    /// <br/> - ``filled`` - all filled
    /// <br/> - ``cancelled`` - manual cancellation
    /// <br/> - ``liquidated`` - cancelled because of liquidation
    /// <br/> - ``ioc`` - Immediate or cancelled, immediately canceled non-immediate execution parts; always ``0`` for ``"opend"`` status
    /// <br/> - ``auto_deleveraged`` - end because of ADL;
    /// <br/> - ``reduce_only`` and ``position_closed`` - end because position closing; always 0 for ``"opend"`` status
    /// <br/> - ``reduce_out`` - cancelled because opposite position opened
    /// </summary>
    [JsonProperty("finish_as")]
    public GateIOFuturesOrderfinishAs FinishAs { get; set; }

    [JsonProperty("status")]
    public GateIOFuturesOrderStatus Status { get; set; }

    [JsonProperty("contract")]
    public string Contract { get; set; }

    /// <summary>
    /// Quantity of order created. Positive number means buying, negative number means selling
    /// </summary>
    [JsonProperty("size")]
    public double Amount { get; set; }

    /// <summary>
    /// Display quantity for iceberg order, 0 for non-iceberg. Note that you will have to pay the taker fee for the hidden size
    /// </summary>
    [JsonProperty("iceberg")]
    public double Iceberg { get; set; }

    /// <summary>
    /// Price of the order, set as "0" for market orders
    /// </summary>
    [JsonProperty("price")]
    public double? Price { get; set; }

    /// <summary>
    /// Is the order to close position
    /// </summary>
    [JsonProperty("close")]
    public bool Close { get; set; }

    /// <summary>
    /// Is position closing order
    /// </summary>
    [JsonProperty("is_close")]
    public bool IsClose { get; set; }

    /// <summary>
    /// Is the order to be reduce-only
    /// </summary>
    [JsonProperty("reduce_only")]
    public bool ReduceOnly { get; set; }

    /// <summary>
    /// Is the order reduce-only
    /// </summary>
    [JsonProperty("is_reduce_only")]
    public bool IsReduceOnly { get; set; }

    /// <summary>
    /// Is the order for liquidation
    /// </summary>
    [JsonProperty("is_liq")]
    public bool IsLiq { get; set; }

    /// <summary>
    /// Time in force
    /// <br/>- `gtc` GoodTillCancelled
    /// <br/>- `ioc` ImmediateOrCancelled, taker only
    /// <br/>- `poc` PendingOrCancelled, makes a post-only order that always enjoys a maker fee
    /// <br/>- `fok` FillOrKill, fill either completely or none
    /// </summary>
    [JsonProperty("tif")]
    public GateIOOrderTimeInForce TIF { get; set; }

    /// <summary>
    /// Quantity left to be traded
    /// </summary>
    [JsonProperty("left")]
    public int Left { get; set; }

    /// <summary>
    /// Fill Price of the order
    /// </summary>
    [JsonProperty("fill_price")]
    public double? FillPrice { get; set; }

    [JsonProperty("text")]
    public string Text { get; set; }

    /// <summary>
    /// Taker fee
    /// </summary>
    [JsonProperty("tkfr")]
    public double? TakerFee { get; set; }

    /// <summary>
    /// Maker fee
    /// </summary>
    [JsonProperty("mkfr")]
    public double? MakerFee { get; set; }

    [JsonProperty("refu")]
    public int Refu { get; set; }

    /// <summary>
    /// Size reduction for an auto deleveraged order, only shown for auto deleverage order
    /// </summary>
    [JsonProperty("auto_size")]
    public string AutoSize { get; set; }

    [JsonProperty("stp_id")]
    public int StpId { get; set; }

    [JsonProperty("stp_act")]
    public string StpAct { get; set; }

    /// <summary>
    /// Amendment message after the whole risk limit tier adjustment
    /// </summary>
    [JsonProperty("amend_text")]
    public string AmendText { get; set; }

    /// <summary>
    /// Additional information attached on the order
    /// </summary>
    [JsonProperty("biz_info")]
    public string BizInfo { get; set; }

    /// <summary>
    /// Built the same way as the contract's GateIOInstrumentId, so Contract must carry the contract
    /// Name for an order to match its instrument.
    /// </summary>
    public string InstrumentId => OrderProcessor.GetInstrumentId(GateIOInstrumentType.Futures, Contract);
    /// <summary>
    /// An unfinished order yields default(DateTime), which is DateTime.MinValue, not null; check
    /// against default before using it.
    /// </summary>
    public DateTime FinishTime => 
        finishTime.HasValue ? 
            DateTimeOffset.FromUnixTimeSeconds(finishTime.Value).UtcDateTime : 
            default;
    /// <summary>
    /// UtcDateTime gives Kind Utc. A missing create_time leaves 0 and so gives the Unix epoch.
    /// </summary>
    public DateTime CreateTime => DateTimeOffset.FromUnixTimeSeconds(createTime).UtcDateTime;

    /// <summary>
    /// Alias for CreateTime; the order's time is when it was created, not when it finished.
    /// </summary>
    public DateTime Time => CreateTime;
    /// <summary>
    /// Fixed, matching the type used to build InstrumentId.
    /// </summary>
    public GateIOInstrumentType SymbolType => GateIOInstrumentType.Futures;
}
