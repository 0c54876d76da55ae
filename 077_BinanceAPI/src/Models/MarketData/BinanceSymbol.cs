/*
 * Data-contract model of one tradable symbol as listed in exchange info, covering in one class
 * precision fields, allowed order types, trading flags and contract fields such as pair, contract
 * type and size, and delivery date. Keys missing from a payload keep their defaults: null for
 * strings and arrays, 0 for numbers and false for flags, so an absent flag reads the same as a
 * false one. Per-symbol trading rules are held in Filters.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceSymbol
    {
        /// <summary>
        /// Filled from the JSON key "symbol", and it is what ToString prints first.
        /// </summary>
        [DataMember(Name = "symbol")]
        public string Name { get; set; }

        [DataMember(Name = "pair")]
        public string Pair { get; set; }

        [DataMember(Name = "contractType")]
        public string ContractType { get; set; }

        [DataMember(Name = "contractStatus")]
        public string ContractStatus { get; set; }

        [DataMember(Name = "contractSize")]
        public double ContractSize { get; set; }

        [DataMember(Name = "underlyingType")]
        public string UnderlyingType { get; set; }

        [DataMember(Name = "status")]
        public string Status { get; set; }

        [DataMember(Name = "baseAsset")]
        public string BaseAsset { get; set; }

        [DataMember(Name = "baseAssetPrecision")]
        public int BaseAssetPrecision { get; set; }

        [DataMember(Name = "quoteAsset")]
        public string QuoteAsset { get; set; }

        [DataMember(Name = "quoteAssetPrecision")]
        public int QuoteAssetPrecision { get; set; }

        /// <summary>
        /// Read from its own key, separate from QuoteAssetPrecision; both are kept as sent.
        /// </summary>
        [DataMember(Name = "quotePrecision")]
        public int QuotePrecision { get; set; }

        [DataMember(Name = "baseCommissionPrecision")]
        public int BaseCommissionPrecision { get; set; }

        [DataMember(Name = "quoteCommissionPrecision")]
        public int QuoteCommissionPrecision { get; set; }

        [DataMember(Name = "orderTypes")]
        public string[] OrderTypes { get; set; }

        [DataMember(Name = "icebergAllowed")]
        public bool IcebergAllowed { get; set; }

        [DataMember(Name = "ocoAllowed")]
        public bool OcoAllowed { get; set; }

        [DataMember(Name = "quoteOrderQtyMarketAllowed")]
        public bool QuoteOrderQuantityMarketAllowed { get; set; }

        [DataMember(Name = "allowTrailingStop")]
        public bool AllowTrailingStop { get; set; }

        [DataMember(Name = "isSpotTradingAllowed")]
        public bool IsSpotTradingAllowed { get; set; }

        [DataMember(Name = "isMarginTradingAllowed")]
        public bool IsMarginTradingAllowed { get; set; }

        [DataMember(Name = "deliveryDate")]
        public long DeliveryDate { get; set; }

        [DataMember(Name = "permissions")]
        public string[] Permissions { get; set; }

        /// <summary>
        /// Each element carries its own Type, so code looking up one rule has to search this array
        /// by that type string.
        /// </summary>
        [DataMember(Name = "filters")]
        public BinanceSymbolFilter[] Filters { get; set; }

        public override string ToString()
        {
            // A null Name or Status prints as empty around the " | " separator.
            return Name + " | " + Status;
        }
    }
}
