using System.Runtime.Serialization;

namespace SoldeZa.API.Models.MarketData
{
    /// <summary>
    /// One trade of a pair (tickHistory); also the base of a latest-price tick.
    /// </summary>
    [DataContract]
    public class SoldeZaTrade
    {
        [DataMember(Name = "pair")]
        public string Pair { get; set; }

        /// <summary>Unix milliseconds.</summary>
        [DataMember(Name = "timestamp")]
        public long Timestamp { get; set; }

        [DataMember(Name = "price")]
        public double Price { get; set; }

        [DataMember(Name = "qty")]
        public double Quantity { get; set; }

        [DataMember(Name = "seqNumber")]
        public long SequenceNumber { get; set; }
    }
}
