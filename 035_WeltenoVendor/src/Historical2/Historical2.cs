/*
 * Defines the wire messages for historical bar data: a time-bar request (TimeBarRequest wrapping
 * TimeBarParameters and an optional ContinuationParameters), the TimeBarReport reply holding a
 * list of TimeBar rows that may each carry a ContinuationSegment, and NonTimedBarRequest, which
 * pairs a BarRange with nested parameter messages. protobuf-net does all encoding and decoding
 * from the ProtoMember tags and formats, and the types themselves hold no logic. Optional scalars
 * keep a nullable backing field: ShouldSerializeX tells protobuf-net whether to write the field,
 * ResetX returns it to unset, and the getter hides the null behind a default value. Enum-like
 * fields are plain uint properties, and nested enums name their values.
 */
using System;
using System.Collections.Generic;

#pragma warning disable CS8981, CS1591
#region Messages
namespace Historical2
{
  /// <summary>
  /// Holds the continuation choice for a request. Both TimeBarParameters (tag 7) and
  /// NonTimedBarRequest (tag 3) reference this same type.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class ContinuationParameters : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// protobuf-net keeps fields whose tags this contract does not declare in this extension store,
    /// and creates the store only when createIfMissing is true. A message that is read and then
    /// written back keeps those fields instead of dropping them. Every message in this namespace
    /// does the same.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// The field is required, so it is written even when it holds 0. It carries a ContinuationType
    /// value as a raw uint; for example, (uint)ContinuationType.ContinuationTypeStandard is 2. A
    /// number outside the enum is stored and sent unchanged.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"continuation_type", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint continuation_type { get; set; }

    /// <summary>
    /// This flag is optional. While the backing field is null, the getter returns false and tag 2
    /// is left off the wire. Assigning false explicitly makes the field present, so false is then
    /// written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"equalize")]
    [global::System.ComponentModel.DefaultValue(default(bool))]
    public bool Equalize
    {
      get => __pbn__Equalize ?? default(bool);
      set => __pbn__Equalize = value;
    }
    /// <summary>
    /// protobuf-net finds this method by naming convention and calls it to decide whether tag 2 is
    /// emitted. It tests whether the field is present, not what its value is.
    /// </summary>
    public bool ShouldSerializeEqualize() => __pbn__Equalize != null;
    /// <summary>
    /// Resetting differs from assigning false: after a reset the field is omitted, while after
    /// assigning false it is written.
    /// </summary>
    public void ResetEqualize() => __pbn__Equalize = null;
    private bool? __pbn__Equalize;

    /// <summary>
    /// Names the values carried in continuation_type. No member has the value 0, so the default
    /// uint of 0 matches no name.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum ContinuationType
    {

      [global::ProtoBuf.ProtoEnum(Name = @"CONTINUATION_TYPE_ACTIVE")]
      ContinuationTypeActive = 1,

      [global::ProtoBuf.ProtoEnum(Name = @"CONTINUATION_TYPE_STANDARD")]
      ContinuationTypeStandard = 2,
    }

  }

  /// <summary>
  /// Describes the bars a time-bar request asks for: a contract, a bar unit with an optional count
  /// of units, a UTC time window and optional filters. The declaration order does not follow the
  /// tag numbers (tag 11 comes before tag 7 here), and only the tag numbers matter to the encoding.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class TimeBarParameters : global::ProtoBuf.IExtensible
  {
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint ContractId { get; set; }

    /// <summary>
    /// Carries a BarUnit value as a raw uint; for example, (uint)BarUnit.BarUnitHour is 7.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"bar_unit", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint bar_unit { get; set; }

    /// <summary>
    /// This field is optional. When it is unset, the getter reports 0 and tag 3 is not written. Use
    /// ShouldSerializeUnitNumber to tell an explicit 0 apart from a missing value.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"unit_number", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint UnitNumber
    {
      get => __pbn__UnitNumber ?? default(uint);
      set => __pbn__UnitNumber = value;
    }
    public bool ShouldSerializeUnitNumber() => __pbn__UnitNumber != null;
    public void ResetUnitNumber() => __pbn__UnitNumber = null;
    private uint? __pbn__UnitNumber;

    /// <summary>
    /// ZigZag maps signed values to unsigned ones before the varint step (0→0, −1→1, 1→2, −2→3).
    /// Negative values therefore cost as few bytes as positive values of similar size.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name = @"from_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long FromUtcTime { get; set; }

    /// <summary>
    /// When unset, this reads as 0 and is not sent. Check ShouldSerializeToUtcTime, not a
    /// comparison with 0, to learn whether an upper bound was given.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"to_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ToUtcTime
    {
      get => __pbn__ToUtcTime ?? default(long);
      set => __pbn__ToUtcTime = value;
    }
    public bool ShouldSerializeToUtcTime() => __pbn__ToUtcTime != null;
    public void ResetToUtcTime() => __pbn__ToUtcTime = null;
    private long? __pbn__ToUtcTime;

    /// <summary>
    /// The field is marked Obsolete, so any code that reads or writes it gets a compiler warning.
    /// It is still encoded as tag 10 whenever it is set, independently of CloseSources.
    /// </summary>
    [global::ProtoBuf.ProtoMember(10, IsRequired = false, Name = @"deprecated_close_price_preference", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.ObsoleteAttribute]
    public uint DeprecatedClosePricePreference
    {
      get => __pbn__DeprecatedClosePricePreference ?? default(uint);
      set => __pbn__DeprecatedClosePricePreference = value;
    }
    public bool ShouldSerializeDeprecatedClosePricePreference() => __pbn__DeprecatedClosePricePreference != null;
    public void ResetDeprecatedClosePricePreference() => __pbn__DeprecatedClosePricePreference = null;
    private uint? __pbn__DeprecatedClosePricePreference;

    /// <summary>
    /// This repeated field is held as an array. It is null until it is assigned or read, and a null
    /// or empty array writes nothing for tag 11.
    /// </summary>
    [global::ProtoBuf.ProtoMember(11, Name = @"close_sources", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint[] CloseSources { get; set; }

    /// <summary>
    /// This is a nested message. While the reference is null, nothing is written for tag 7.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, Name = @"continuation_parameters")]
    public ContinuationParameters ContinuationParameters { get; set; }

    /// <summary>
    /// This is a repeated uint field with the same null-or-empty rule as CloseSources, but under
    /// tag 8.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, Name = @"tick_types", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint[] TickTypes { get; set; }

    /// <summary>
    /// Same presence pattern as UnitNumber: when unset, it reads as 0 and tag 9 is omitted.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"update_interval", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint UpdateInterval
    {
      get => __pbn__UpdateInterval ?? default(uint);
      set => __pbn__UpdateInterval = value;
    }
    public bool ShouldSerializeUpdateInterval() => __pbn__UpdateInterval != null;
    public void ResetUpdateInterval() => __pbn__UpdateInterval = null;
    private uint? __pbn__UpdateInterval;

    /// <summary>
    /// Names the bar_unit values, ordered from the longest unit (1, year) to the shortest (8,
    /// minute). No member is 0.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum BarUnit
    {

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_YEAR")]
      BarUnitYear = 1,

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_SEMI_ANNUAL")]
      BarUnitSemiAnnual = 2,

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_QUARTER")]
      BarUnitQuarter = 3,

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_MONTH")]
      BarUnitMonth = 4,

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_WEEK")]
      BarUnitWeek = 5,

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_DAY")]
      BarUnitDay = 6,

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_HOUR")]
      BarUnitHour = 7,

      [global::ProtoBuf.ProtoEnum(Name = @"BAR_UNIT_MIN")]
      BarUnitMin = 8,
    }

  }

  /// <summary>
  /// Pairs a request id with one TimeBarParameters message and a request type.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class TimeBarRequest : global::ProtoBuf.IExtensible
  {
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// The field is required, so the id is always on the wire, even when it is 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint RequestId { get; set; }

    /// <summary>
    /// If this is left null, the request is encoded with no parameters at all; nothing here rejects
    /// that.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, Name = @"time_bar_parameters")]
    public TimeBarParameters TimeBarParameters { get; set; }

    /// <summary>
    /// No Name is given, so protobuf-net uses the member name request_type as the field name; on
    /// the wire only tag 3 counts. It holds a RequestType value as a uint; for example, 2 means
    /// subscribe.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_type
    {
      get => __pbn__request_type ?? default(uint);
      set => __pbn__request_type = value;
    }
    /// <summary>
    /// These method names repeat the property name exactly, lowercase included, because
    /// protobuf-net finds the ShouldSerialize and Reset members by appending the member name.
    /// Renaming the property without renaming these methods breaks presence tracking.
    /// </summary>
    public bool ShouldSerializerequest_type() => __pbn__request_type != null;
    public void Resetrequest_type() => __pbn__request_type = null;
    private uint? __pbn__request_type;

    /// <summary>
    /// Get, subscribe and drop map to 1, 2 and 3. An unset request_type reads as 0, which matches
    /// none of them.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum RequestType
    {

      [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_GET")]
      RequestTypeGet = 1,

      [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_SUBSCRIBE")]
      RequestTypeSubscribe = 2,

      [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_DROP")]
      RequestTypeDrop = 3,
    }

  }

  /// <summary>
  /// Holds three optional identifiers, two strings and a contract id, attached to a TimeBar. Any
  /// combination of them may be present.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class ContinuationSegment : global::ProtoBuf.IExtensible
  {
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"quarevia_short_contract_symbol", DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.ComponentModel.DefaultValue("")]
    public string QuareviaShortContractSymbol
    {
      // The getter returns an empty string when the field is unset, so callers never receive null.
      // Assigning null puts the field back to unset. Assigning an empty string makes it present,
      // so it is written as a zero-length string.
      get => __pbn__QuareviaShortContractSymbol ?? "";
      set => __pbn__QuareviaShortContractSymbol = value;
    }
    public bool ShouldSerializeQuareviaShortContractSymbol() => __pbn__QuareviaShortContractSymbol != null;
    public void ResetQuareviaShortContractSymbol() => __pbn__QuareviaShortContractSymbol = null;
    private string __pbn__QuareviaShortContractSymbol;

    /// <summary>
    /// Unlike the required ContractId in TimeBarParameters, this one is optional. When unset, it
    /// reads as 0 and is not written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint ContractId
    {
      get => __pbn__ContractId ?? default(uint);
      set => __pbn__ContractId = value;
    }
    public bool ShouldSerializeContractId() => __pbn__ContractId != null;
    public void ResetContractId() => __pbn__ContractId = null;
    private uint? __pbn__ContractId;

    /// <summary>
    /// Same string presence pattern as the symbol above, but under tag 3.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"contract_symbol", DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.ComponentModel.DefaultValue("")]
    public string ContractSymbol
    {
      get => __pbn__ContractSymbol ?? "";
      set => __pbn__ContractSymbol = value;
    }
    public bool ShouldSerializeContractSymbol() => __pbn__ContractSymbol != null;
    public void ResetContractSymbol() => __pbn__ContractSymbol = null;
    private string __pbn__ContractSymbol;
  }

  /// <summary>
  /// One bar of a TimeBarReport. Only BarUtcTime is required; every price, volume and count is
  /// optional. A bar can therefore carry, for example, only a close price and a tick volume.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class TimeBar : global::ProtoBuf.IExtensible
  {
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// The field is required and ZigZag-encoded. It is the one member every TimeBar always has on
    /// the wire.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"bar_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long BarUtcTime { get; set; }

    /// <summary>
    /// Prices are signed longs with ZigZag encoding. An unset price reads as 0, so test
    /// ShouldSerializeScaledOpenPrice before treating 0 as a real price. The high, low and close
    /// fields below follow the same rule.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"scaled_open_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ScaledOpenPrice
    {
      get => __pbn__ScaledOpenPrice ?? default(long);
      set => __pbn__ScaledOpenPrice = value;
    }
    public bool ShouldSerializeScaledOpenPrice() => __pbn__ScaledOpenPrice != null;
    public void ResetScaledOpenPrice() => __pbn__ScaledOpenPrice = null;
    private long? __pbn__ScaledOpenPrice;

    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"scaled_high_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ScaledHighPrice
    {
      get => __pbn__ScaledHighPrice ?? default(long);
      set => __pbn__ScaledHighPrice = value;
    }
    public bool ShouldSerializeScaledHighPrice() => __pbn__ScaledHighPrice != null;
    public void ResetScaledHighPrice() => __pbn__ScaledHighPrice = null;
    private long? __pbn__ScaledHighPrice;

    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"scaled_low_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ScaledLowPrice
    {
      get => __pbn__ScaledLowPrice ?? default(long);
      set => __pbn__ScaledLowPrice = value;
    }
    public bool ShouldSerializeScaledLowPrice() => __pbn__ScaledLowPrice != null;
    public void ResetScaledLowPrice() => __pbn__ScaledLowPrice = null;
    private long? __pbn__ScaledLowPrice;

    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"scaled_close_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ScaledClosePrice
    {
      get => __pbn__ScaledClosePrice ?? default(long);
      set => __pbn__ScaledClosePrice = value;
    }
    public bool ShouldSerializeScaledClosePrice() => __pbn__ScaledClosePrice != null;
    public void ResetScaledClosePrice() => __pbn__ScaledClosePrice = null;
    private long? __pbn__ScaledClosePrice;

    /// <summary>
    /// This obsolete ulong at tag 6 sits beside Volume at tag 15. The two are independent fields,
    /// and nothing here copies one into the other, so a reader has to check whichever one the
    /// sender filled.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"scaled_volume", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.ObsoleteAttribute]
    public ulong ScaledVolume
    {
      get => __pbn__ScaledVolume ?? default(ulong);
      set => __pbn__ScaledVolume = value;
    }
    public bool ShouldSerializeScaledVolume() => __pbn__ScaledVolume != null;
    public void ResetScaledVolume() => __pbn__ScaledVolume = null;
    private ulong? __pbn__ScaledVolume;

    /// <summary>
    /// This is a nested Quarevia.Decimal message rather than a scalar, so it has no ShouldSerialize
    /// or Reset pair: null means absent and is not written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(15, IsRequired = false, Name = @"volume", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public Quarevia.Decimal Volume { get; set; }

    /// <summary>
    /// This field is optional and ZigZag-encoded like the times. When unset, it reads as 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"trade_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long TradeDate
    {
      get => __pbn__TradeDate ?? default(long);
      set => __pbn__TradeDate = value;
    }
    public bool ShouldSerializeTradeDate() => __pbn__TradeDate != null;
    public void ResetTradeDate() => __pbn__TradeDate = null;
    private long? __pbn__TradeDate;

    /// <summary>
    /// Same pairing as ScaledVolume: this field uses tag 8, and CommodityVolume uses tag 16.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name = @"scaled_commodity_volume", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.ObsoleteAttribute]
    public ulong ScaledCommodityVolume
    {
      get => __pbn__ScaledCommodityVolume ?? default(ulong);
      set => __pbn__ScaledCommodityVolume = value;
    }
    public bool ShouldSerializeScaledCommodityVolume() => __pbn__ScaledCommodityVolume != null;
    public void ResetScaledCommodityVolume() => __pbn__ScaledCommodityVolume = null;
    private ulong? __pbn__ScaledCommodityVolume;

    [global::ProtoBuf.ProtoMember(16, IsRequired = false, Name = @"commodity_volume", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public Quarevia.Decimal CommodityVolume { get; set; }

    /// <summary>
    /// Same pairing again: this field uses tag 9, and OpenInterest uses tag 17.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"scaled_open_interest", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.ObsoleteAttribute]
    public ulong ScaledOpenInterest
    {
      get => __pbn__ScaledOpenInterest ?? default(ulong);
      set => __pbn__ScaledOpenInterest = value;
    }
    public bool ShouldSerializeScaledOpenInterest() => __pbn__ScaledOpenInterest != null;
    public void ResetScaledOpenInterest() => __pbn__ScaledOpenInterest = null;
    private ulong? __pbn__ScaledOpenInterest;

    [global::ProtoBuf.ProtoMember(17, IsRequired = false, Name = @"open_interest", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public Quarevia.Decimal OpenInterest { get; set; }

    /// <summary>
    /// Same pairing again: this field uses tag 10, and CommodityOpenInterest uses tag 18.
    /// </summary>
    [global::ProtoBuf.ProtoMember(10, IsRequired = false, Name = @"scaled_commodity_open_interest", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.ObsoleteAttribute]
    public ulong ScaledCommodityOpenInterest
    {
      get => __pbn__ScaledCommodityOpenInterest ?? default(ulong);
      set => __pbn__ScaledCommodityOpenInterest = value;
    }
    public bool ShouldSerializeScaledCommodityOpenInterest() => __pbn__ScaledCommodityOpenInterest != null;
    public void ResetScaledCommodityOpenInterest() => __pbn__ScaledCommodityOpenInterest = null;
    private ulong? __pbn__ScaledCommodityOpenInterest;

    [global::ProtoBuf.ProtoMember(18, IsRequired = false, Name = @"commodity_open_interest", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public Quarevia.Decimal CommodityOpenInterest { get; set; }

    /// <summary>
    /// This field follows the price pattern: optional, ZigZag-encoded, and 0 when unset.
    /// </summary>
    [global::ProtoBuf.ProtoMember(11, IsRequired = false, Name = @"scaled_settlement_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ScaledSettlementPrice
    {
      get => __pbn__ScaledSettlementPrice ?? default(long);
      set => __pbn__ScaledSettlementPrice = value;
    }
    public bool ShouldSerializeScaledSettlementPrice() => __pbn__ScaledSettlementPrice != null;
    public void ResetScaledSettlementPrice() => __pbn__ScaledSettlementPrice = null;
    private long? __pbn__ScaledSettlementPrice;

    /// <summary>
    /// Tag 19 is a field separate from ScaledClosePrice at tag 5, so one bar may carry both, either
    /// or neither.
    /// </summary>
    [global::ProtoBuf.ProtoMember(19, IsRequired = false, Name = @"scaled_exchange_close_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ScaledExchangeClosePrice
    {
      get => __pbn__ScaledExchangeClosePrice ?? default(long);
      set => __pbn__ScaledExchangeClosePrice = value;
    }
    public bool ShouldSerializeScaledExchangeClosePrice() => __pbn__ScaledExchangeClosePrice != null;
    public void ResetScaledExchangeClosePrice() => __pbn__ScaledExchangeClosePrice = null;
    private long? __pbn__ScaledExchangeClosePrice;

    /// <summary>
    /// Unsigned counts use plain varints; for example, 300 takes two bytes. When unset, the count
    /// reads as 0 and is not written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(12, IsRequired = false, Name = @"tick_volume", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public ulong TickVolume
    {
      get => __pbn__TickVolume ?? default(ulong);
      set => __pbn__TickVolume = value;
    }
    public bool ShouldSerializeTickVolume() => __pbn__TickVolume != null;
    public void ResetTickVolume() => __pbn__TickVolume = null;
    private ulong? __pbn__TickVolume;

    /// <summary>
    /// Same encoding and presence rule as TickVolume, but under tag 13.
    /// </summary>
    [global::ProtoBuf.ProtoMember(13, IsRequired = false, Name = @"commodity_tick_volume", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public ulong CommodityTickVolume
    {
      get => __pbn__CommodityTickVolume ?? default(ulong);
      set => __pbn__CommodityTickVolume = value;
    }
    public bool ShouldSerializeCommodityTickVolume() => __pbn__CommodityTickVolume != null;
    public void ResetCommodityTickVolume() => __pbn__CommodityTickVolume = null;
    private ulong? __pbn__CommodityTickVolume;

    /// <summary>
    /// This stays null unless the sender attached a segment, and a null segment is not written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(14, Name = @"continuation_segment")]
    public ContinuationSegment ContinuationSegment { get; set; }
  }

  /// <summary>
  /// The reply message: the echoed request id, a status, the bars, and several optional flags and
  /// text fields.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class TimeBarReport : global::ProtoBuf.IExtensible
  {
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint RequestId { get; set; }

    /// <summary>
    /// The field is required, so a status value is always present on the wire, even when it is 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"status_code", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint StatusCode { get; set; }

    /// <summary>
    /// No DataFormat is given, so protobuf-net uses its default for long, a two's-complement
    /// varint, rather than the ZigZag format the other times use. Both sides have to use that same
    /// format for tag 4.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"up_to_utc_time")]
    public long UpToUtcTime
    {
      get => __pbn__UpToUtcTime ?? default(long);
      set => __pbn__UpToUtcTime = value;
    }
    public bool ShouldSerializeUpToUtcTime() => __pbn__UpToUtcTime != null;
    public void ResetUpToUtcTime() => __pbn__UpToUtcTime = null;
    private long? __pbn__UpToUtcTime;

    /// <summary>
    /// Unlike the other optional bools, this one reads as true when unset. A report without tag 5
    /// therefore counts as complete, and only an explicitly written false marks it incomplete.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"is_report_complete", DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.ComponentModel.DefaultValue(true)]
    public bool IsReportComplete
    {
      get => __pbn__IsReportComplete ?? true;
      set => __pbn__IsReportComplete = value;
    }
    public bool ShouldSerializeIsReportComplete() => __pbn__IsReportComplete != null;
    public void ResetIsReportComplete() => __pbn__IsReportComplete = null;
    private bool? __pbn__IsReportComplete;

    /// <summary>
    /// This obsolete plain string is kept as tag 6 alongside Details at tag 8. The two are separate
    /// fields.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"text_message", DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.ComponentModel.DefaultValue("")]
    [global::System.ObsoleteAttribute]
    public string TextMessage
    {
      get => __pbn__TextMessage ?? "";
      set => __pbn__TextMessage = value;
    }
    public bool ShouldSerializeTextMessage() => __pbn__TextMessage != null;
    public void ResetTextMessage() => __pbn__TextMessage = null;
    private string __pbn__TextMessage;

    /// <summary>
    /// When unset, this reads as false and is not written. Setting it to false explicitly makes it
    /// present.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"truncated", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool Truncated
    {
      get => __pbn__Truncated ?? default(bool);
      set => __pbn__Truncated = value;
    }
    public bool ShouldSerializeTruncated() => __pbn__Truncated != null;
    public void ResetTruncated() => __pbn__Truncated = null;
    private bool? __pbn__Truncated;

    /// <summary>
    /// This is a nested Shared1.Text message. A null reference is omitted from the encoding.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, Name = @"details")]
    public Shared1.Text Details { get; set; }

    /// <summary>
    /// Same presence pattern as Truncated, but under tag 9.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"reached_start_of_data", DataFormat = global::ProtoBuf.DataFormat.Default)]
    public bool ReachedStartOfData
    {
      get => __pbn__ReachedStartOfData ?? default(bool);
      set => __pbn__ReachedStartOfData = value;
    }
    public bool ShouldSerializeReachedStartOfData() => __pbn__ReachedStartOfData != null;
    public void ResetReachedStartOfData() => __pbn__ReachedStartOfData = null;
    private bool? __pbn__ReachedStartOfData;

    /// <summary>
    /// This property has only a getter and starts as an empty list, so it is never null.
    /// protobuf-net adds decoded bars into this instance, and callers fill it with Add rather than
    /// assigning a new list. Bars are encoded in list order, and an empty list writes no tag 3
    /// entries.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name = @"time_bars")]
    public global::System.Collections.Generic.List<TimeBar> TimeBars { get; } = new global::System.Collections.Generic.List<TimeBar>();

  }

  /// <summary>
  /// Selects bars by a required Count, with an optional UTC time, an optional index and an optional
  /// direction.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class BarRange : global::ProtoBuf.IExtensible
  {
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// This field is optional and ZigZag-encoded. When unset, it reads as 0, so check
    /// ShouldSerializeUtcTime to tell a real 0 from a missing value.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long UtcTime
    {
      get => __pbn__UtcTime ?? default(long);
      set => __pbn__UtcTime = value;
    }
    public bool ShouldSerializeUtcTime() => __pbn__UtcTime != null;
    public void ResetUtcTime() => __pbn__UtcTime = null;
    private long? __pbn__UtcTime;

    /// <summary>
    /// The field is required, so the count is written even when it is 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"count", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint Count { get; set; }

    /// <summary>
    /// The index is signed and ZigZag-encoded, so a negative value such as −1 is sent as 1 and
    /// costs one byte.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"index", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int Index
    {
      get => __pbn__Index ?? default(int);
      set => __pbn__Index = value;
    }
    public bool ShouldSerializeIndex() => __pbn__Index != null;
    public void ResetIndex() => __pbn__Index = null;
    private int? __pbn__Index;

    /// <summary>
    /// No Name is given, so the member name serves as the field name. The field holds a raw
    /// TimeDirection value. Since the enum names only 1, an unset field reads as 0, which has no
    /// name.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint time_direction
    {
      get => __pbn__time_direction ?? default(uint);
      set => __pbn__time_direction = value;
    }
    public bool ShouldSerializetime_direction() => __pbn__time_direction != null;
    public void Resettime_direction() => __pbn__time_direction = null;
    private uint? __pbn__time_direction;

    /// <summary>
    /// This enum has a single member, so any value other than 1 in time_direction has no name here.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum TimeDirection
    {

      [global::ProtoBuf.ProtoEnum(Name = @"TIME_DIRECTION_BACKWARD")]
      TimeDirectionBackward = 1,
    }

  }

  /// <summary>
  /// Bundles a request id and type, an optional continuation choice and contract id, a BarRange,
  /// tick types, and five nested parameter messages. The contract lets any combination of these be
  /// set, and each null reference is left out.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class NonTimedBarRequest : global::ProtoBuf.IExtensible
  {
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private global::ProtoBuf.IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"request_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint RequestId { get; set; }

    /// <summary>
    /// The request type sits at tag 2 here, while TimeBarRequest uses tag 3, so the two messages
    /// cannot share a field layout.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false, DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint request_type
    {
      get => __pbn__request_type ?? default(uint);
      set => __pbn__request_type = value;
    }
    public bool ShouldSerializerequest_type() => __pbn__request_type != null;
    public void Resetrequest_type() => __pbn__request_type = null;
    private uint? __pbn__request_type;

    /// <summary>
    /// This reuses ContinuationParameters, the same type referenced from TimeBarParameters.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name = @"continuation_parameters")]
    public ContinuationParameters ContinuationParameters { get; set; }

    /// <summary>
    /// This field is optional. When unset, it reads as 0 and tag 4 is omitted.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"contract_id", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint ContractId
    {
      get => __pbn__ContractId ?? default(uint);
      set => __pbn__ContractId = value;
    }
    public bool ShouldSerializeContractId() => __pbn__ContractId != null;
    public void ResetContractId() => __pbn__ContractId = null;
    private uint? __pbn__ContractId;

    /// <summary>
    /// A null BarRange is not written, and nothing here requires one.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, Name = @"bar_range")]
    public BarRange BarRange { get; set; }

    /// <summary>
    /// Tag 10 is declared between tags 5 and 6; the encoding follows tag numbers, not declaration
    /// order.
    /// </summary>
    [global::ProtoBuf.ProtoMember(10, Name = @"tick_types", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    public uint[] TickTypes { get; set; }

    /// <summary>
    /// Each of the five parameter references is independent and not shown here. Any that is null
    /// writes nothing for its tag.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, Name = @"constant_volume_bar_parameters")]
    public ConstantVolumeBarParameters ConstantVolumeBarParameters { get; set; }

    [global::ProtoBuf.ProtoMember(7, Name = @"point_and_figure_parameters")]
    public PointAndFigureParameters PointAndFigureParameters { get; set; }

    [global::ProtoBuf.ProtoMember(8, Name = @"renko_bar_parameters")]
    public RenkoBarParameters RenkoBarParameters { get; set; }

    [global::ProtoBuf.ProtoMember(9, Name = @"range_bar_parameters")]
    public RangeBarParameters RangeBarParameters { get; set; }

    [global::ProtoBuf.ProtoMember(11, Name = @"tick_bar_parameters")]
    public TickBarParameters TickBarParameters { get; set; }

    /// <summary>
    /// Has the same names and values as TimeBarRequest.RequestType but is a distinct nested type,
    /// so values move between the two only through a cast or the raw uint.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum RequestType
    {

      [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_GET")]
      RequestTypeGet = 1,

      [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_SUBSCRIBE")]
      RequestTypeSubscribe = 2,

      [global::ProtoBuf.ProtoEnum(Name = @"REQUEST_TYPE_DROP")]
      RequestTypeDrop = 3,
    }

  }

}
#pragma warning restore CS8981, CS1591
#endregion
