using System.Runtime.Serialization;

namespace SoldeZa.API.Models.MarketData
{
    /// <summary>
    /// 24-hour figures of a pair (24hInfo).
    /// </summary>
    [DataContract]
    public class SoldeZa24HInfo
    {
        [DataMember(Name = "pair")]
        public string Pair { get; set; }

        [DataMember(Name = "high")]
        public double High { get; set; }

        [DataMember(Name = "low")]
        public double Low { get; set; }

        [DataMember(Name = "volume")]
        public double Volume { get; set; }

        /// <summary>Change over 24 hours as a fraction of the price 24 hours ago (0.1 = +10%).</summary>
        [DataMember(Name = "delta")]
        public double Delta { get; set; }

        [DataMember(Name = "sentimentData")]
        public SoldeZaSentimentData SentimentData { get; set; }
    }
}
