/*
 * Enumerations for quote requests, history events, tick feeds, trade sides, order scope and candle
 * settings. Members marked with EnumMember carry the text that a serializer honoring that
 * attribute reads and writes instead of the member name. Only RequestStatus binds
 * StringEnumConverter on the type itself, so the other enums are serialized as text only where a
 * string converter is supplied.
 */
namespace DxFeedVendor.Quotes
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Converters;
    using System;
    using System.Runtime.Serialization;

    internal enum FieldValueType
    {
        [EnumMember(Value = "number")] Number,
        [EnumMember(Value = "string")] String
    }

    internal enum HistoryEventType
    {
        [EnumMember(Value = "Candle")] Candle,
        [EnumMember(Value = "TimeAndSale")] TimeAndSale
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum RequestStatus
    {
        /// <summary>
        /// Unknown is value 0, the default, and has no EnumMember, so StringEnumConverter writes it
        /// by its name.
        /// </summary>
        Unknown,
        [EnumMember(Value = "OK")] Ok,
        [EnumMember(Value = "TIMED_OUT")] TimedOut
    }

    internal enum TickDataFeed
    {
        [EnumMember(Value = "tickdata")] TickData,
        [EnumMember(Value = "tickdata-ffm")] TickDataFfm,
        [EnumMember(Value = "tickdata-lon")] TickDataLon,
        [EnumMember(Value = "tickdata-ist")] TickDataIst
    }

    internal enum AggressorSide
    {
        /// <summary>
        /// Undefined is value 0, the default for an uninitialized field.
        /// </summary>
        Undefined,
        Buy,
        Sell
    }

    internal enum OrderScope
    {
        Composite,
        Regional,
        Aggregate,
        Order
    }

    internal enum CandlePeriodType
    {
        [EnumMember(Value = "tick")] Tick,
        [EnumMember(Value = "s")] Second, // Seconds
        [EnumMember(Value = "m")] Minute, // Minutes
        [EnumMember(Value = "h")] Hour, // Hours
        [EnumMember(Value = "d")] Day, // Days
        [EnumMember(Value = "w")] Week, // Weeks
        [EnumMember(Value = "mo")] Month, // Months
        [EnumMember(Value = "o")] OptionExpiration,
        Year,
        [EnumMember(Value = "v")] Volume, // Volume
        [EnumMember(Value = "p")] Price // Price
    }

    internal enum CandleAlignment
    {
        Midnight,
        Session
    }

    internal enum CandlePrice
    {
        [EnumMember(Value = "last")] Last, // builds a candle based on last price
        [EnumMember(Value = "bid")] Bid, // builds a candle based on bid price
        [EnumMember(Value = "ask")] Ask, // builds a candle based on ask price
        [EnumMember(Value = "mark")] Mark, // builds a candle based on mark price
        /// <summary>
        /// Settlement's text "s" is the same as Second's in CandlePeriodType; the two are told
        /// apart only by which enum a field holds.
        /// </summary>
        [EnumMember(Value = "s")] Settlement
    }
}
