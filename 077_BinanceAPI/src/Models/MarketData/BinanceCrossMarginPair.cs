/*
 * Data-contract model of one cross-margin pair, read from JSON keys that differ from the property
 * names where the attributes say so.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceCrossMarginPair
    {
        [DataMember(Name = "id")]
        public long Id { get; set; }

        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }

        /// <summary>
        /// The short keys "base" and "quote" land in BaseAsset and QuoteAsset.
        /// </summary>
        [DataMember(Name = "base")]
        public string BaseAsset { get; set; }

        [DataMember(Name = "quote")]
        public string QuoteAsset { get; set; }

        [DataMember(Name = "isBuyAllowed")]
        public bool IsBuyAllowed { get; set; }

        [DataMember(Name = "isSellAllowed")]
        public bool IsSellAllowed { get; set; }

        [DataMember(Name = "isMarginTrade")]
        public bool IsMarginTrade { get; set; }
    }
}
