/*
 * Describes one price quote as a protobuf-net message. A quote type and scaled price are required;
 * time, source price, yield, volume, indicators, sales condition, trade attributes, currency-rate
 * price and premium are optional. The nested enums name the numbers that the uint members type,
 * sales_condition and Indicators carry, so readers cast between them. Optional scalars keep a
 * nullable backing field that the matching ShouldSerialize method checks before writing and the
 * Reset method clears. Reference-typed members are left out when null, and unknown fields are kept
 * in the extension object and written back.
 */
using ProtoBuf;
using System;
using Quarevia;

namespace MarketData2
{
    [global::ProtoBuf.ProtoContract()]
    public class Quote : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Created only when the library passes createIfMissing as true; holds any field this class
        /// does not declare.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoContract()]
        public enum Type
        {
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_TRADE")]
            TypeTrade = 0,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_BESTBID")]
            TypeBestbid = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_BESTASK")]
            TypeBestask = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_BID")]
            TypeBid = 3,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_ASK")]
            TypeAsk = 4,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_SETTLEMENT")]
            TypeSettlement = 5,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_IMPLIED_BID")]
            TypeImpliedBid = 10,
            [global::ProtoBuf.ProtoEnum(Name = @"TYPE_IMPLIED_ASK")]
            TypeImpliedAsk = 11,
        }

        [global::ProtoBuf.ProtoContract()]
        public enum SalesCondition
        {
            [global::ProtoBuf.ProtoEnum(Name = @"SALES_CONDITION_HIT")]
            SalesConditionHit = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"SALES_CONDITION_TAKE")]
            SalesConditionTake = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"SALES_CONDITION_SPREAD_LEG")]
            SalesConditionSpreadLeg = 3,
            [global::ProtoBuf.ProtoEnum(Name = @"SALES_CONDITION_BUY_SIDE_AGGRESSOR")]
            SalesConditionBuySideAggressor = 4,
            [global::ProtoBuf.ProtoEnum(Name = @"SALES_CONDITION_SELL_SIDE_AGGRESSOR")]
            SalesConditionSellSideAggressor = 5,
        }

        [global::ProtoBuf.ProtoContract()]
        public enum Indicator
        {
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_OPEN")]
            IndicatorOpen = 1,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_HIGH")]
            IndicatorHigh = 2,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_LOW")]
            IndicatorLow = 3,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_LAST")]
            IndicatorLast = 4,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_CLOSE")]
            IndicatorClose = 11,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_PAST")]
            IndicatorPast = 5,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_FALL_BACK_TO_TRADE_OR_SETTLEMENT")]
            IndicatorFallBackToTradeOrSettlement = 6,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_INSERTION")]
            IndicatorInsertion = 7,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_DELETION")]
            IndicatorDeletion = 8,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_OFF_MARKET")]
            IndicatorOffMarket = 9,
            [global::ProtoBuf.ProtoEnum(Name = @"INDICATOR_CURRENCY_RATE_CHANGED")]
            IndicatorCurrencyRateChanged = 10,
        }

        /// <summary>
        /// Required, so a trade quote, whose type is 0, is still written on the wire.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true)]
        public uint type { get; set; }

        private long? __pbn__QuoteUtcTime;
        /// <summary>
        /// ZigZag encoding keeps small negative values short; as a plain varint, any negative long
        /// takes ten bytes.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name=@"quote_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long QuoteUtcTime
        {
          get => __pbn__QuoteUtcTime ?? default(long);
          set => __pbn__QuoteUtcTime = value;
        }
        public bool ShouldSerializeQuoteUtcTime() => __pbn__QuoteUtcTime != null;
        public void ResetQuoteUtcTime() => __pbn__QuoteUtcTime = null;

        /// <summary>
        /// Required and ZigZag encoded, so a price of 0 is still sent and negatives stay compact.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name=@"scaled_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledPrice { get; set; }

        private long? __pbn__ScaledSourcePrice;
        [global::ProtoBuf.ProtoMember(8, IsRequired = false, Name=@"scaled_source_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledSourcePrice
        {
          get => __pbn__ScaledSourcePrice ?? default(long);
          set => __pbn__ScaledSourcePrice = value;
        }
        public bool ShouldSerializeScaledSourcePrice() => __pbn__ScaledSourcePrice != null;
        public void ResetScaledSourcePrice() => __pbn__ScaledSourcePrice = null;

        private double? __pbn__PriceYield;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name=@"price_yield")]
        public double PriceYield
        {
          get => __pbn__PriceYield ?? default(double);
          set => __pbn__PriceYield = value;
        }
        public bool ShouldSerializePriceYield() => __pbn__PriceYield != null;
        public void ResetPriceYield() => __pbn__PriceYield = null;

        private ulong? __pbn__ScaledVolume;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name=@"scaled_volume")]
        [global::System.Obsolete]
        public ulong ScaledVolume
        {
          get => __pbn__ScaledVolume ?? default(ulong);
          set => __pbn__ScaledVolume = value;
        }
        public bool ShouldSerializeScaledVolume() => __pbn__ScaledVolume != null;
        public void ResetScaledVolume() => __pbn__ScaledVolume = null;

        /// <summary>
        /// Null when absent, and only a non-null value is written.
        /// </summary>
        [global::ProtoBuf.ProtoMember(11, IsRequired = false, Name=@"volume")]
        public Quarevia.Decimal Volume { get; set; }

        /// <summary>
        /// Repeated field with no initializer, so a newly built Quote has a null array; check for
        /// null before reading it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(5, Name=@"indicators")]
        public uint[] Indicators { get; set; }

        private uint? __pbn__sales_condition;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false)]
        public uint sales_condition
        {
            get => __pbn__sales_condition ?? default(uint);
            set => __pbn__sales_condition = value;
        }
        /// <summary>
        /// protobuf-net finds these methods by the exact property name, lower case included;
        /// renaming the property without them breaks the pairing, and the nullable field would no
        /// longer decide whether the field is written.
        /// </summary>
        public bool ShouldSerializesales_condition() => __pbn__sales_condition != null;
        public void Resetsales_condition() => __pbn__sales_condition = null;

        [global::ProtoBuf.ProtoMember(9, IsRequired = false, Name=@"trade_attributes")]
        public MarketData2.TradeAttributes TradeAttributes { get; set; }

        private long? __pbn__ScaledCurrencyRatePrice;
        /// <summary>
        /// Unset reads as 0, like the other optional scaled longs;
        /// ShouldSerializeScaledCurrencyRatePrice tells whether a value was given.
        /// </summary>
        [global::ProtoBuf.ProtoMember(10, IsRequired = false, Name=@"scaled_currency_rate_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledCurrencyRatePrice
        {
          get => __pbn__ScaledCurrencyRatePrice ?? default(long);
          set => __pbn__ScaledCurrencyRatePrice = value;
        }
        public bool ShouldSerializeScaledCurrencyRatePrice() => __pbn__ScaledCurrencyRatePrice != null;
        public void ResetScaledCurrencyRatePrice() => __pbn__ScaledCurrencyRatePrice = null;

        private long? __pbn__ScaledPremium;
        [global::ProtoBuf.ProtoMember(12, IsRequired = false, Name=@"scaled_premium", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public long ScaledPremium
        {
          get => __pbn__ScaledPremium ?? default(long);
          set => __pbn__ScaledPremium = value;
        }
        public bool ShouldSerializeScaledPremium() => __pbn__ScaledPremium != null;
        public void ResetScaledPremium() => __pbn__ScaledPremium = null;
    }
}
