/*
 * Deserialized reply for one spot order, extending the shared order reply base. Millisecond Unix
 * timestamps are kept as nullable raw fields and exposed through DateTime properties that return
 * default when the field is absent, and IsFilled reports whether anything was executed.
 */
using System;
using KuCoinVendor.Common;
using Newtonsoft.Json;

namespace KuCoinVendor.Spot;

using global::KuCoinVendor.Internal;
using OrderBase = 납.OrderReplyBase;

internal class SpotOrder : OrderBase
{
    [JsonProperty("funds")]
    public double? Funds { get; set; }

    [JsonProperty("feeCurrency")]
    public string FeeCurrency { get; set; }

    [JsonProperty("cancelAfter")]
    internal long? CancelAfterMs { get; set; }

    public DateTime CancelAfter
    {
        get => !CancelAfterMs.HasValue ? default : DateTimeOffset.FromUnixTimeMilliseconds(CancelAfterMs.Value).UtcDateTime;
    }

    [JsonProperty("tradeType")]
    public TradeType TradeType { get; set; }

    [JsonProperty("userId")]
    public string UserId { get; set; }

    [JsonProperty("status")]
    public string Status { get; set; }

    [JsonProperty("orderTime")]
    internal long? OrderTimeMs { get; set; }

    public DateTime OrderTime
    {
        get => !OrderTimeMs.HasValue ? default : DateTimeOffset.FromUnixTimeMilliseconds(OrderTimeMs.Value).UtcDateTime;
    }

    [JsonProperty("takerFeeRate")]
    public double? TakerFeeRate { get; set; }

    [JsonProperty("makerFeeRate")]
    public double? MakerFeeRate { get; set; }

    [JsonProperty("stopTriggerTime")]
    internal long? StopTriggerTimeMs { get; set; }

    public DateTime StopTriggerTime
    {
        get => !StopTriggerTimeMs.HasValue ? default : DateTimeOffset.FromUnixTimeMilliseconds(StopTriggerTimeMs.Value).UtcDateTime;
    }

    [JsonProperty("opType")]
    public string OperationType { get; set; }

    [JsonProperty("dealFunds")]
    public double? DealFunds { get; set; }

    [JsonProperty("dealSize")]
    public double? DealSize { get; set; }

    [JsonProperty("fee")]
    public double? Fee { get; set; }

    /// <summary>
    /// Plain bools, so an absent field deserializes as false.
    /// </summary>
    [JsonProperty("stopTriggered")]
    public bool IsStopTriggered { get; set; }

    [JsonProperty("isActive")]
    public bool IsActive { get; set; }

    /// <summary>
    /// True when either executed funds or executed size is present and nonzero: DealSize 0 with
    /// DealFunds null gives false, while DealSize 0 with DealFunds 12.5 gives true. Each "is not
    /// null and not 0" pattern binds to its own property before the || is applied.
    /// </summary>
    public override bool IsFilled => DealFunds is not null and not 0 || DealSize is not null and not 0;
}
