using System;
using GateIOVendor.API.REST.JsonConverters;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models;

/// <summary>
/// Contract for a swap.
/// </summary>
class GateIOFuturesContract : IGateIOInstrument, IGateIOFundingInstrument
{
    /// <summary>
    /// Expected as base and quote joined by an underscore; the instrument ID and both currency IDs
    /// below are all derived from it.
    /// </summary>
    [JsonProperty("name")]
    public string Name { get; set; }
    /// <summary>
    /// Recomputed on every read from the fixed Futures type and Name. An order's InstrumentId uses
    /// the same call with its Contract, so the two match when Contract equals Name.
    /// </summary>
    public string GateIOInstrumentId => OrderProcessor.GetInstrumentId(InstrumentType, Name);

    /// <summary>
    /// Has no JsonProperty attribute, so Newtonsoft fills it only from a JSON member named Root,
    /// matched case-insensitively.
    /// </summary>
    public string Root { get; set; }
    /// <summary>
    /// Same value as GateIOInstrumentId; the platform symbol and the exchange ID are one string.
    /// </summary>
    public string SymbolId => GateIOInstrumentId;

    /// <summary>
    /// Wraps a non-nullable property, so this never returns null.
    /// </summary>
    public double? FundingRate => fundingRate;
    /// <summary>
    /// Reads Unix seconds. When funding_next_apply is absent the property stays 0 and this gives
    /// the epoch itself, not null. The result holds UTC clock time with Kind Unspecified.
    /// </summary>
    public DateTime? FundingTime => DateTimeOffset.FromUnixTimeSeconds(nextFundingTime).DateTime;
    public bool IsValid => FundingTime.HasValue;

    [JsonProperty("type")]
    public string ContractType { get; set; }

    /// <summary>
    /// Contract size of one order quantity, in quote currency.
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("quanto_multiplier")]
    public double QuantoMultiplier { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("ref_discount_rate")]
    public double RefDiscountRate { get; set; }

    /// <summary>
    /// Price orders beyond this deviation from median index price will be rejected.
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("order_price_deviate")]
    public double OrderPriceDeviate { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("maintenance_rate")]
    public double MaintenanceRate { get; set; }

    [JsonProperty("mark_type")]
    public string MarkType { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("last_price")]
    public double LastPrice { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("mark_price")]
    public double MarkPrice { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("index_price")]
    public double IndexPrice { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("funding_rate_indicative")]
    public double FundingRateIndicative { get; set; }

    /// <summary>
    /// Decimal precision for mark price. [0]: no rounding. 1: 1 digit after decimal point..15.
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("mark_price_round")]
    public double MarkPriceRound { get; set; }

    /// <summary>
    /// Referenced to calculate funding offset to base rate
    /// </summary>
    [JsonProperty("funding_offset")]
    public double FundingOffset { get; set; }

    /// <summary>
    /// Is in delisting
    /// </summary>
    [JsonProperty("in_delisting")]
    public bool InDelisting { get; set; }

    /// <summary>
    /// Risk limit base, may not be real-time
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("risk_limit_base")]
    public double RiskLimitBase { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("interest_rate")]
    public double InterestRate { get; set; }

    /// <summary>
    /// Decimal precision for order price. [0]: no rounding. 1: 1 digit after decimal point..15.
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("order_price_round")]
    public double OrderPriceRound { get; set; }

    /// <summary>
    /// Minimum order size
    /// </summary>
    [JsonProperty("order_size_min")]
    public double OrderSizeMin { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("ref_rebate_rate")]
    public double RefRebateRate { get; set; }

    /// <summary>
    /// Funding application interval
    /// </summary>
    [JsonProperty("funding_interval")]
    public long FundingInterval { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("risk_limit_step")]
    public double RiskLimitStep { get; set; }

    /// <summary>
    /// Minimum allowed leverage
    /// </summary>
    [JsonConverter(typeof(JsonStringToIntOrDefaultConverter)), JsonProperty("leverage_min")]
    public int LeverageMin { get; set; }

    /// <summary>
    /// Maximum allowed leverage
    /// </summary>
    [JsonConverter(typeof(JsonStringToIntOrDefaultConverter)), JsonProperty("leverage_max")]
    public int LeverageMax { get; set; }

    /// <summary>
    /// Maximum value allowed by risk limit
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("risk_limit_max")]
    public double RiskLimitMax { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("maker_fee_rate")]
    public double MakerFeeRate { get; set; }

    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("taker_fee_rate")]
    public double TakerFeeRate { get; set; }

    /// <summary>
    /// Funding rate
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("funding_rate")]
    internal double fundingRate { get; set; }

    /// <summary>
    /// Maximum order size
    /// </summary>
    [JsonProperty("order_size_max")]
    public long OrderSizeMax { get; set; }

    /// <summary>
    /// Next funding time
    /// </summary>
    [JsonProperty("funding_next_apply")]
    internal long nextFundingTime { get; set; }

    /// <summary>
    /// Maximum number of open orders at the same time
    /// </summary>
    [JsonProperty("orders_limit")]
    public int OrdersLimit { get; set; }

    /// <summary>
    /// Is this contract enables bonus
    /// </summary>
    [JsonProperty("enable_bonus")]
    public bool EnableBonus { get; set; }

    /// <summary>
    /// Is this contract enables credit
    /// </summary>
    [JsonProperty("enable_credit")]
    public bool EnableCredit { get; set; }

    /// <summary>
    /// Funding rate cap ratio
    /// </summary>
    [JsonConverter(typeof(JsonStringToDoubleOrDefaultConverter)), JsonProperty("funding_cap_ratio")]
    public double FundingCapRatio { get; set; }

    /// <summary>
    /// Fixed for this type and fed into GateIOInstrumentId, so every contract is identified as
    /// futures whatever ContractType holds.
    /// </summary>
    public GateIOInstrumentType InstrumentType => GateIOInstrumentType.Futures;
    /// <summary>
    /// Takes the second part of Name, e.g. "BTC_USDT" gives "USDT". A Name without an underscore
    /// throws IndexOutOfRangeException; parts after the second are ignored.
    /// </summary>
    public string QuotingCurrencyAssetID => this.Name.Split('_')[1];
    /// <summary>
    /// Takes the first part, e.g. "BTC_USDT" gives "BTC"; a null Name throws here and in the quote
    /// ID.
    /// </summary>
    public string BaseCurrencyAssetID => this.Name.Split('_')[0];
}
