/*
 * Declares protobuf-net message contracts for market data: MarketValues carries a trading day's
 * prices, volumes and related figures, with an optional MarketYields sub-message at tag 16;
 * AtTheMoneyStrikeRequest and AtTheMoneyStrikeReport form a request and reply pair; DetailedDOM
 * holds a list of DetailedDOMAtPrice levels, and each level holds a list of DetailedDOMOrder
 * entries. Most scalar members share one pattern: a nullable backing field records whether the
 * value was set or received, and protobuf-net calls ShouldSerializeX to decide whether to write
 * it. Each class also keeps unrecognised wire fields in its own extension slot, so they survive a
 * read-modify-write round trip.
 */
namespace MarketData2
{
    using scg = global::System.Collections.Generic;
    /// <summary>
    /// Tags are listed out of numeric order (25, 26 and 27 follow 4, and 21 follows 6), but only
    /// the number in each ProtoMember decides which wire field a member reads and writes.
    /// Renumbering or reusing a tag would make this class misread messages from peers that still
    /// use the old numbers.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class MarketValues : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Starts as null and holds fields whose tags this class does not declare. Keeping them
        /// here lets a message be decoded and re-encoded without losing those fields.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        /// <summary>
        /// protobuf-net calls this through IExtensible; with createIfMissing true,
        /// Extensible.GetExtensionObject creates the slot on first use through the ref parameter.
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// A null value means "not present", which differs from a present zero. Setting
        /// ScaledOpenPrice = 0 makes the backing field non-null, so the field is written with value
        /// 0; after ResetScaledOpenPrice the getter still returns 0, but nothing is written.
        /// </summary>
        private long? __pbn__ScaledOpenPrice;
        /// <summary>
        /// ZigZag maps signed values to small unsigned varints: -1 becomes 1, 1 becomes 2, and -64
        /// becomes 127, which fits in one byte. A negative long written as a plain varint would
        /// take ten bytes. A peer must use the same encoding for this tag or it will decode
        /// different numbers.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"scaled_open_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledOpenPrice
        {
            // Returns 0 when the field is absent, so callers that must tell absent from zero
            // should check ShouldSerializeScaledOpenPrice instead.
            get => __pbn__ScaledOpenPrice ?? default;
            set => __pbn__ScaledOpenPrice = value;
        }
        /// <summary>
        /// protobuf-net finds this method by its name pattern and uses it to decide whether to
        /// write the field. Renaming it or the property would break that pairing, and the value
        /// would then be written even when unset.
        /// </summary>
        public bool ShouldSerializeScaledOpenPrice() => __pbn__ScaledOpenPrice != null;
        /// <summary>
        /// Clears presence without touching other fields. Assigning 0 through the setter is not the
        /// same, because that still marks the field as present.
        /// </summary>
        public void ResetScaledOpenPrice() => __pbn__ScaledOpenPrice = null;

        private long? __pbn__ScaledHighPrice;
        [global::ProtoBuf.ProtoMember(2, Name = @"scaled_high_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledHighPrice
        {
            get => __pbn__ScaledHighPrice ?? default;
            set => __pbn__ScaledHighPrice = value;
        }
        public bool ShouldSerializeScaledHighPrice() => __pbn__ScaledHighPrice != null;
        public void ResetScaledHighPrice() => __pbn__ScaledHighPrice = null;

        private long? __pbn__ScaledLowPrice;
        [global::ProtoBuf.ProtoMember(3, Name = @"scaled_low_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledLowPrice
        {
            get => __pbn__ScaledLowPrice ?? default;
            set => __pbn__ScaledLowPrice = value;
        }
        public bool ShouldSerializeScaledLowPrice() => __pbn__ScaledLowPrice != null;
        public void ResetScaledLowPrice() => __pbn__ScaledLowPrice = null;

        private long? __pbn__ScaledLastPrice;
        /// <summary>
        /// Still mapped to tag 4, so older messages that carry this field keep decoding. The
        /// Obsolete attribute only makes the compiler warn at each use in C# code.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"scaled_last_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.ObsoleteAttribute]
        public long ScaledLastPrice
        {
            get => __pbn__ScaledLastPrice ?? default;
            set => __pbn__ScaledLastPrice = value;
        }
        public bool ShouldSerializeScaledLastPrice() => __pbn__ScaledLastPrice != null;
        public void ResetScaledLastPrice() => __pbn__ScaledLastPrice = null;

        private long? __pbn__ScaledClosePrice;
        /// <summary>
        /// Tags 25 to 27 come after the lower-numbered fields and use the same ZigZag,
        /// presence-tracked pattern as the older price fields.
        /// </summary>
        [global::ProtoBuf.ProtoMember(25, Name = @"scaled_close_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledClosePrice
        {
            get => __pbn__ScaledClosePrice ?? default;
            set => __pbn__ScaledClosePrice = value;
        }
        public bool ShouldSerializeScaledClosePrice() => __pbn__ScaledClosePrice != null;
        public void ResetScaledClosePrice() => __pbn__ScaledClosePrice = null;

        private long? __pbn__ScaledLastPriceNoSettlement;
        [global::ProtoBuf.ProtoMember(26, Name = @"scaled_last_price_no_settlement", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledLastPriceNoSettlement
        {
            get => __pbn__ScaledLastPriceNoSettlement ?? default;
            set => __pbn__ScaledLastPriceNoSettlement = value;
        }
        public bool ShouldSerializeScaledLastPriceNoSettlement() => __pbn__ScaledLastPriceNoSettlement != null;
        public void ResetScaledLastPriceNoSettlement() => __pbn__ScaledLastPriceNoSettlement = null;

        private long? __pbn__ScaledExchangeClosePrice;
        [global::ProtoBuf.ProtoMember(27, Name = @"scaled_exchange_close_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledExchangeClosePrice
        {
            get => __pbn__ScaledExchangeClosePrice ?? default;
            set => __pbn__ScaledExchangeClosePrice = value;
        }
        public bool ShouldSerializeScaledExchangeClosePrice() => __pbn__ScaledExchangeClosePrice != null;
        public void ResetScaledExchangeClosePrice() => __pbn__ScaledExchangeClosePrice = null;

        private long? __pbn__ScaledYesterdaySettlement;
        [global::ProtoBuf.ProtoMember(5, Name = @"scaled_yesterday_settlement", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledYesterdaySettlement
        {
            get => __pbn__ScaledYesterdaySettlement ?? default;
            set => __pbn__ScaledYesterdaySettlement = value;
        }
        public bool ShouldSerializeScaledYesterdaySettlement() => __pbn__ScaledYesterdaySettlement != null;
        public void ResetScaledYesterdaySettlement() => __pbn__ScaledYesterdaySettlement = null;

        /// <summary>
        /// Obsolete integer volume; TotalVolume at tag 21 carries the same quantity as a
        /// Quarevia.Decimal. A reader may receive either one, depending on the sender.
        /// </summary>
        private ulong? __pbn__ScaledTotalVolume;
        /// <summary>
        /// Unlike the price fields, this unsigned value uses the plain varint format, because it
        /// can never be negative and needs no ZigZag mapping.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"scaled_total_volume", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [global::System.ObsoleteAttribute]
        public ulong ScaledTotalVolume
        {
            get => __pbn__ScaledTotalVolume ?? default;
            set => __pbn__ScaledTotalVolume = value;
        }
        public bool ShouldSerializeScaledTotalVolume() => __pbn__ScaledTotalVolume != null;
        public void ResetScaledTotalVolume() => __pbn__ScaledTotalVolume = null;

        /// <summary>
        /// Has no backing nullable or ShouldSerialize pair, so whether it is written depends on how
        /// protobuf-net handles a Quarevia.Decimal value in this property.
        /// </summary>
        [global::ProtoBuf.ProtoMember(21, Name = @"total_volume")]
        public Quarevia.Decimal TotalVolume { get; set; }

        private long? __pbn__ScaledYesterdayLast;
        [global::ProtoBuf.ProtoMember(7, Name = @"scaled_yesterday_last", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.ObsoleteAttribute]
        public long ScaledYesterdayLast
        {
            get => __pbn__ScaledYesterdayLast ?? default;
            set => __pbn__ScaledYesterdayLast = value;
        }
        public bool ShouldSerializeScaledYesterdayLast() => __pbn__ScaledYesterdayLast != null;
        public void ResetScaledYesterdayLast() => __pbn__ScaledYesterdayLast = null;

        private long? __pbn__ScaledIndicativeOpen;
        [global::ProtoBuf.ProtoMember(8, Name = @"scaled_indicative_open", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledIndicativeOpen
        {
            get => __pbn__ScaledIndicativeOpen ?? default;
            set => __pbn__ScaledIndicativeOpen = value;
        }
        public bool ShouldSerializeScaledIndicativeOpen() => __pbn__ScaledIndicativeOpen != null;
        public void ResetScaledIndicativeOpen() => __pbn__ScaledIndicativeOpen = null;

        private ulong? __pbn__ScaledIndicativeOpenVolume;
        /// <summary>
        /// An obsolete unsigned integer at tag 15 that sits beside IndicativeOpenVolume at tag 22.
        /// Both tags are still declared, so a message may carry either.
        /// </summary>
        [global::ProtoBuf.ProtoMember(15, IsRequired = false, Name = @"scaled_indicative_open_volume", DataFormat = global::ProtoBuf.DataFormat.Default)]
        [global::System.ObsoleteAttribute]
        public ulong ScaledIndicativeOpenVolume
        {
            get => __pbn__ScaledIndicativeOpenVolume ?? default;
            set => __pbn__ScaledIndicativeOpenVolume = value;
        }
        public bool ShouldSerializeScaledIndicativeOpenVolume() => __pbn__ScaledIndicativeOpenVolume != null;
        public void ResetScaledIndicativeOpenVolume() => __pbn__ScaledIndicativeOpenVolume = null;

        /// <summary>
        /// Declared as a Quarevia.Decimal with no presence methods, like TotalVolume and
        /// OpenInterest.
        /// </summary>
        [global::ProtoBuf.ProtoMember(22, Name = @"indicative_open_volume")]
        public Quarevia.Decimal IndicativeOpenVolume { get; set; }
        /// <summary>
        /// Required, with no nullable backing field, so it is always written, even when it is 0.
        /// Readers always get a value, and absent and zero cannot be told apart.
        /// </summary>
        [global::ProtoBuf.ProtoMember(9, IsRequired = true, Name = @"day_index", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int DayIndex { get; set; }

        private long? __pbn__ScaledOpenInterest;
        /// <summary>
        /// Obsolete but still mapped to tag 10. OpenInterest at tag 23 is the Quarevia.Decimal
        /// member declared next to it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(10, Name = @"scaled_open_interest", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.ObsoleteAttribute]
        public long ScaledOpenInterest
        {
            get => __pbn__ScaledOpenInterest ?? default;
            set => __pbn__ScaledOpenInterest = value;
        }
        public bool ShouldSerializeScaledOpenInterest() => __pbn__ScaledOpenInterest != null;
        public void ResetScaledOpenInterest() => __pbn__ScaledOpenInterest = null;

        [global::ProtoBuf.ProtoMember(23, Name = @"open_interest")]
        public Quarevia.Decimal OpenInterest { get; set; }

        /// <summary>
        /// The only count-like scalar here with a presence flag and TwosComplement format. For a
        /// uint this is a plain varint: 300 takes two bytes.
        /// </summary>
        private uint? __pbn__TickVolume;
        [global::ProtoBuf.ProtoMember(11, IsRequired = false, Name = @"tick_volume", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint TickVolume
        {
            get => __pbn__TickVolume ?? default;
            set => __pbn__TickVolume = value;
        }
        public bool ShouldSerializeTickVolume() => __pbn__TickVolume != null;
        public void ResetTickVolume() => __pbn__TickVolume = null;

        private long? __pbn__ScaledSettlement;
        [global::ProtoBuf.ProtoMember(12, Name = @"scaled_settlement", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledSettlement
        {
            get => __pbn__ScaledSettlement ?? default;
            set => __pbn__ScaledSettlement = value;
        }
        public bool ShouldSerializeScaledSettlement() => __pbn__ScaledSettlement != null;
        public void ResetScaledSettlement() => __pbn__ScaledSettlement = null;

        private long? __pbn__ScaledMarkerPrice;
        [global::ProtoBuf.ProtoMember(18, Name = @"scaled_marker_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledMarkerPrice
        {
            get => __pbn__ScaledMarkerPrice ?? default;
            set => __pbn__ScaledMarkerPrice = value;
        }
        public bool ShouldSerializeScaledMarkerPrice() => __pbn__ScaledMarkerPrice != null;
        public void ResetScaledMarkerPrice() => __pbn__ScaledMarkerPrice = null;

        private long? __pbn__ScaledLastTradePrice;
        [global::ProtoBuf.ProtoMember(19, Name = @"scaled_last_trade_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledLastTradePrice
        {
            get => __pbn__ScaledLastTradePrice ?? default;
            set => __pbn__ScaledLastTradePrice = value;
        }
        public bool ShouldSerializeScaledLastTradePrice() => __pbn__ScaledLastTradePrice != null;
        public void ResetScaledLastTradePrice() => __pbn__ScaledLastTradePrice = null;

        [global::ProtoBuf.ProtoMember(24, Name = @"last_trade_volume")]
        public Quarevia.Decimal LastTradeVolume { get; set; }
        /// <summary>
        /// A repeated field with a setter and no initialiser, so it can be null on a new instance.
        /// IsPacked is not set, so protobuf-net writes each element as its own tagged varint.
        /// </summary>
        [global::ProtoBuf.ProtoMember(13, IsRequired = false, Name = @"cleared_fields", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint[] ClearedFields { get; set; }
        /// <summary>
        /// Required like DayIndex, so it is always written, including a value of 0. It is
        /// ZigZag-encoded, so negative values stay compact.
        /// </summary>
        [global::ProtoBuf.ProtoMember(14, IsRequired = true, Name = @"trade_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long TradeDate { get; set; }

        /// <summary>
        /// Presence-tracked like the price fields, so a SessionIndex of 0 that was set on purpose
        /// is still written and can be told apart from one that was never set.
        /// </summary>
        private uint? __pbn__SessionIndex;
        [global::ProtoBuf.ProtoMember(17, IsRequired = false, Name = @"session_index", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint SessionIndex
        {
            get => __pbn__SessionIndex ?? default;
            set => __pbn__SessionIndex = value;
        }
        public bool ShouldSerializeSessionIndex() => __pbn__SessionIndex != null;
        public void ResetSessionIndex() => __pbn__SessionIndex = null;

        /// <summary>
        /// A nested message written as a length-delimited sub-message. A null reference is not
        /// written, and on read the whole MarketYields object arrives only if tag 16 is present.
        /// </summary>
        [global::ProtoBuf.ProtoMember(16, IsRequired = false, Name = @"market_yields", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public MarketYields MarketYields { get; set; }

        private long? __pbn__ScaledCurrencyRatePrice;
        [global::ProtoBuf.ProtoMember(20, Name = @"scaled_currency_rate_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledCurrencyRatePrice
        {
            get => __pbn__ScaledCurrencyRatePrice ?? default;
            set => __pbn__ScaledCurrencyRatePrice = value;
        }
        public bool ShouldSerializeScaledCurrencyRatePrice() => __pbn__ScaledCurrencyRatePrice != null;
        public void ResetScaledCurrencyRatePrice() => __pbn__ScaledCurrencyRatePrice = null;
    }

    /// <summary>
    /// Carries a double counterpart for most MarketValues price fields, using the same
    /// presence-tracking pattern. Its tag numbers are separate from those of MarketValues, so the
    /// two classes can be numbered independently.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class MarketYields : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Null means absent. After Reset the getter returns 0.0, which could also be a real yield,
        /// so ShouldSerializeYieldOfOpenPrice is the only way to tell the two apart.
        /// </summary>
        private double? __pbn__YieldOfOpenPrice;
        /// <summary>
        /// FixedSize writes the double as eight raw bytes, so each present yield costs eight bytes
        /// plus the tag, whatever its value.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"yield_of_open_price", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfOpenPrice
        {
            get => __pbn__YieldOfOpenPrice ?? default;
            set => __pbn__YieldOfOpenPrice = value;
        }
        public bool ShouldSerializeYieldOfOpenPrice() => __pbn__YieldOfOpenPrice != null;
        public void ResetYieldOfOpenPrice() => __pbn__YieldOfOpenPrice = null;

        private double? __pbn__YieldOfHighPrice;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"yield_of_high_price", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfHighPrice
        {
            get => __pbn__YieldOfHighPrice ?? default;
            set => __pbn__YieldOfHighPrice = value;
        }
        public bool ShouldSerializeYieldOfHighPrice() => __pbn__YieldOfHighPrice != null;
        public void ResetYieldOfHighPrice() => __pbn__YieldOfHighPrice = null;

        private double? __pbn__YieldOfLowPrice;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"yield_of_low_price", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfLowPrice
        {
            get => __pbn__YieldOfLowPrice ?? default;
            set => __pbn__YieldOfLowPrice = value;
        }
        public bool ShouldSerializeYieldOfLowPrice() => __pbn__YieldOfLowPrice != null;
        public void ResetYieldOfLowPrice() => __pbn__YieldOfLowPrice = null;

        private double? __pbn__YieldOfLastPrice;
        /// <summary>
        /// Obsolete but still bound to tag 4, so messages from senders that fill it still decode
        /// into this property.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"yield_of_last_price", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        [global::System.ObsoleteAttribute]
        public double YieldOfLastPrice
        {
            get => __pbn__YieldOfLastPrice ?? default;
            set => __pbn__YieldOfLastPrice = value;
        }
        public bool ShouldSerializeYieldOfLastPrice() => __pbn__YieldOfLastPrice != null;
        public void ResetYieldOfLastPrice() => __pbn__YieldOfLastPrice = null;

        private double? __pbn__YieldOfClosePrice;
        /// <summary>
        /// Tags 9 to 11 come after tag 8 in number but appear earlier in the class; only the
        /// numbers matter on the wire.
        /// </summary>
        [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name = @"yield_of_close_price", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfClosePrice
        {
            get => __pbn__YieldOfClosePrice ?? default;
            set => __pbn__YieldOfClosePrice = value;
        }
        public bool ShouldSerializeYieldOfClosePrice() => __pbn__YieldOfClosePrice != null;
        public void ResetYieldOfClosePrice() => __pbn__YieldOfClosePrice = null;

        private double? __pbn__YieldOfLastPriceNoSettlement;
        [global::ProtoBuf.ProtoMember(10, IsRequired = false, Name = @"yield_of_last_price_no_settlement", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfLastPriceNoSettlement
        {
            get => __pbn__YieldOfLastPriceNoSettlement ?? default;
            set => __pbn__YieldOfLastPriceNoSettlement = value;
        }
        public bool ShouldSerializeYieldOfLastPriceNoSettlement() => __pbn__YieldOfLastPriceNoSettlement != null;
        public void ResetYieldOfLastPriceNoSettlement() => __pbn__YieldOfLastPriceNoSettlement = null;

        private double? __pbn__YieldOfExchangeClosePrice;
        [global::ProtoBuf.ProtoMember(11, IsRequired = false, Name = @"yield_of_exchange_close_price", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfExchangeClosePrice
        {
            get => __pbn__YieldOfExchangeClosePrice ?? default;
            set => __pbn__YieldOfExchangeClosePrice = value;
        }
        public bool ShouldSerializeYieldOfExchangeClosePrice() => __pbn__YieldOfExchangeClosePrice != null;
        public void ResetYieldOfExchangeClosePrice() => __pbn__YieldOfExchangeClosePrice = null;

        private double? __pbn__YieldOfYesterdaySettlement;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"yield_of_yesterday_settlement", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfYesterdaySettlement
        {
            get => __pbn__YieldOfYesterdaySettlement ?? default;
            set => __pbn__YieldOfYesterdaySettlement = value;
        }
        public bool ShouldSerializeYieldOfYesterdaySettlement() => __pbn__YieldOfYesterdaySettlement != null;
        public void ResetYieldOfYesterdaySettlement() => __pbn__YieldOfYesterdaySettlement = null;

        private double? __pbn__YieldOfYesterdayLast;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"yield_of_yesterday_last", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        [global::System.ObsoleteAttribute]
        public double YieldOfYesterdayLast
        {
            get => __pbn__YieldOfYesterdayLast ?? default;
            set => __pbn__YieldOfYesterdayLast = value;
        }
        public bool ShouldSerializeYieldOfYesterdayLast() => __pbn__YieldOfYesterdayLast != null;
        public void ResetYieldOfYesterdayLast() => __pbn__YieldOfYesterdayLast = null;

        private double? __pbn__YieldOfIndicativeOpen;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"yield_of_indicative_open", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfIndicativeOpen
        {
            get => __pbn__YieldOfIndicativeOpen ?? default;
            set => __pbn__YieldOfIndicativeOpen = value;
        }
        public bool ShouldSerializeYieldOfIndicativeOpen() => __pbn__YieldOfIndicativeOpen != null;
        public void ResetYieldOfIndicativeOpen() => __pbn__YieldOfIndicativeOpen = null;

        private double? __pbn__YieldOfSettlement;
        [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name = @"yield_of_settlement", DataFormat = global::ProtoBuf.DataFormat.FixedSize)]
        public double YieldOfSettlement
        {
            get => __pbn__YieldOfSettlement ?? default;
            set => __pbn__YieldOfSettlement = value;
        }
        public bool ShouldSerializeYieldOfSettlement() => __pbn__YieldOfSettlement != null;
        public void ResetYieldOfSettlement() => __pbn__YieldOfSettlement = null;
    }

    /// <summary>
    /// The whole request is one required string, which is written even when it is empty.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class AtTheMoneyStrikeRequest : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Required and not presence-tracked; the value is sent as a length-prefixed UTF-8 string.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"option_maturity_id", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public string OptionMaturityId { get; set; }
    }

    /// <summary>
    /// The reply holds one optional strike. A report that leaves it unset sends no fields at all,
    /// and a reader then sees Strike as 0 with ShouldSerializeStrike false.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class AtTheMoneyStrikeReport : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// An int rather than a long, unlike the price fields in MarketValues. ZigZag still keeps
        /// small negative strikes short: -2 encodes as 3.
        /// </summary>
        private int? __pbn__Strike;
        [global::ProtoBuf.ProtoMember(1, Name = @"strike", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int Strike
        {
            get => __pbn__Strike ?? default;
            set => __pbn__Strike = value;
        }
        public bool ShouldSerializeStrike() => __pbn__Strike != null;
        public void ResetStrike() => __pbn__Strike = null;
    }

    /// <summary>
    /// Three optional flags describe the book as a whole, and PriceLevels carries the per-price
    /// entries. Each flag tracks presence, so an unset flag reads as false but is not written.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class DetailedDOM : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Set true or false on purpose, it is written either way. Only ResetIsDetailedDomComplete
        /// stops it from being sent.
        /// </summary>
        private bool? __pbn__IsDetailedDomComplete;
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"is_detailed_dom_complete", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsDetailedDomComplete
        {
            get => __pbn__IsDetailedDomComplete ?? default;
            set => __pbn__IsDetailedDomComplete = value;
        }
        public bool ShouldSerializeIsDetailedDomComplete() => __pbn__IsDetailedDomComplete != null;
        public void ResetIsDetailedDomComplete() => __pbn__IsDetailedDomComplete = null;

        private bool? __pbn__IsStale;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"is_stale", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsStale
        {
            get => __pbn__IsStale ?? default;
            set => __pbn__IsStale = value;
        }
        public bool ShouldSerializeIsStale() => __pbn__IsStale != null;
        public void ResetIsStale() => __pbn__IsStale = null;

        /// <summary>
        /// DetailedDOMAtPrice has its own IsSnapshot at tag 3 of its own class, so the whole book
        /// and each price level can carry separate flags.
        /// </summary>
        private bool? __pbn__IsSnapshot;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsSnapshot
        {
            get => __pbn__IsSnapshot ?? default;
            set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

        /// <summary>
        /// Get-only and created empty, so it is never null. protobuf-net adds decoded items to this
        /// existing list, so reading into an instance that already has levels appends the new ones
        /// rather than replacing them.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"price_levels", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public scg::List<DetailedDOMAtPrice> PriceLevels { get; } = new scg::List<DetailedDOMAtPrice>();
    }

    /// <summary>
    /// One price and side in the book, with its own snapshot flag and list of orders. Side is
    /// required, while price and flag are optional.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class DetailedDOMAtPrice : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Presence-tracked, so a level whose scaled price is 0 on purpose is still sent and
        /// differs from a level with no price.
        /// </summary>
        private long? __pbn__ScaledPrice;
        [global::ProtoBuf.ProtoMember(1, Name = @"scaled_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledPrice
        {
            get => __pbn__ScaledPrice ?? default;
            set => __pbn__ScaledPrice = value;
        }
        public bool ShouldSerializeScaledPrice() => __pbn__ScaledPrice != null;
        public void ResetScaledPrice() => __pbn__ScaledPrice = null;

        /// <summary>
        /// Required and not nullable, so it is always written, even when it is 0.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"side", DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
        public uint Side { get; set; }

        /// <summary>
        /// Tracked apart from DetailedDOM.IsSnapshot. A reader that needs to know whether the flag
        /// was sent should call ShouldSerializeIsSnapshot instead of reading the property, which
        /// returns false when absent.
        /// </summary>
        private bool? __pbn__IsSnapshot;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"is_snapshot", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public bool IsSnapshot
        {
            get => __pbn__IsSnapshot ?? default;
            set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

        /// <summary>
        /// Like PriceLevels, it starts empty, is never null and cannot be replaced. Decoding
        /// appends to it, so callers that reuse an instance must clear it first.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"orders", DataFormat = global::ProtoBuf.DataFormat.Default)]
        public scg::List<DetailedDOMOrder> Orders { get; } = new scg::List<DetailedDOMOrder>();
    }

}
