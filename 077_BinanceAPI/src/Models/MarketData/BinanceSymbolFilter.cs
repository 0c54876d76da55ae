/*
 * Data-contract model of one symbol filter: a single class covers every filter type, and Type
 * tells which group of nullable fields the payload filled. Fields that a filter type doesn't send
 * stay null, so readers should check for null rather than assume 0. The constants repeat the
 * filter type names so callers can compare them against Type.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceSymbolFilter
    {
        // Filter types by the rule they carry (the vendor picks a symbol's filters by these).
        public const string FilterTypeForPrice = BinanceAPI.Models.Constants.BinanceSymbolFilterType.PRICE_FILTER;
        public const string FilterTypeForLotSize = BinanceAPI.Models.Constants.BinanceSymbolFilterType.LOT_SIZE;
        public const string FilterTypeForMarketLotSize = BinanceAPI.Models.Constants.BinanceSymbolFilterType.MARKET_LOT_SIZE;
        public const string FilterTypeForMinNotional = BinanceAPI.Models.Constants.BinanceSymbolFilterType.MIN_NOTIONAL;
        public const string FilterTypeForNotional = BinanceAPI.Models.Constants.BinanceSymbolFilterType.NOTIONAL;
        public const string FilterTypeForMaxNotional = BinanceAPI.Models.Constants.BinanceSymbolFilterType.MAX_NOTIONAL;
        public const string FilterTypeForTrailingStopDelta = BinanceAPI.Models.Constants.BinanceSymbolFilterType.TRAILING_DELTA;

        [DataMember(Name = "filterType")]
        public string Type { get; set; }

        /// <summary>
        /// Price, quantity and notional bounds are read as double rather than decimal.
        /// </summary>
        [DataMember(Name = "minPrice")]
        public double? MinPrice { get; set; }

        [DataMember(Name = "maxPrice")]
        public double? MaxPrice { get; set; }

        [DataMember(Name = "tickSize")]
        public double? TickSize { get; set; }

        [DataMember(Name = "minQty")]
        public double? MinQuantity { get; set; }

        [DataMember(Name = "maxQty")]
        public double? MaxQuantity { get; set; }

        [DataMember(Name = "stepSize")]
        public double? StepSize { get; set; }

        [DataMember(Name = "minNotional")]
        public double? MinNotional { get; set; }

        [DataMember(Name = "maxNotional")]
        public double? MaxNotional { get; set; }

        /// <summary>
        /// An alias of MinNotional with no storage of its own, so a filter sending "notional" fills
        /// MinNotional; if a payload holds both keys, whichever the serializer sets last wins.
        /// </summary>
        [DataMember(Name = "notional")]
        public double? Notional
        {
            get => MinNotional;
            set => MinNotional = value;
        }

        /// <summary>
        /// The trailing delta bounds are whole numbers, unlike the double bounds above.
        /// </summary>
        [DataMember(Name = "minTrailingAboveDelta")]
        public long? MinTrailingAboveDelta { get; set; }

        [DataMember(Name = "maxTrailingAboveDelta")]
        public long? MaxTrailingAboveDelta { get; set; }

        [DataMember(Name = "minTrailingBelowDelta")]
        public long? MinTrailingBelowDelta { get; set; }

        [DataMember(Name = "maxTrailingBelowDelta")]
        public long? MaxTrailingBelowDelta { get; set; }

        public override string ToString()
        {
            // A null Type prints as an empty string.
            return Type ?? "";
        }
    }
}
