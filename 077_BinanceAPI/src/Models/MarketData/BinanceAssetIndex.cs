/*
 * Data-contract model of one symbol's index record; each property is filled from the JSON key
 * named in its DataMember attribute, and keys absent from the payload leave the default 0 or null.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceAssetIndex
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }

        [DataMember(Name = "time")]
        public long Time { get; set; }

        /// <summary>
        /// The bid and ask values come as four parallel pairs, buffers and rates in plain and
        /// auto-exchange form, each held as decimal so the digits sent are kept exactly.
        /// </summary>
        [DataMember(Name = "index")]
        public decimal Index { get; set; }

        [DataMember(Name = "bidBuffer")]
        public decimal BidBuffer { get; set; }

        [DataMember(Name = "askBuffer")]
        public decimal AskBuffer { get; set; }

        [DataMember(Name = "bidRate")]
        public decimal BidRate { get; set; }

        [DataMember(Name = "askRate")]
        public decimal AskRate { get; set; }

        [DataMember(Name = "autoExchangeBidBuffer")]
        public decimal AutoExchangeBidBuffer { get; set; }

        [DataMember(Name = "autoExchangeAskBuffer")]
        public decimal AutoExchangeAskBuffer { get; set; }

        [DataMember(Name = "autoExchangeBidRate")]
        public decimal AutoExchangeBidRate { get; set; }

        [DataMember(Name = "autoExchangeAskRate")]
        public decimal AutoExchangeAskRate { get; set; }
    }
}
