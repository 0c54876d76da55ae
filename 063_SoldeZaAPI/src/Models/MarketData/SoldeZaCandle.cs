using System.Runtime.Serialization;

namespace SoldeZa.API.Models.MarketData
{
    /// <summary>
    /// One bar of the price history (candleHistory).
    /// </summary>
    [DataContract]
    public class SoldeZaCandle
    {
        /// <summary>Unix milliseconds of the bar's start.</summary>
        [DataMember(Name = "timestamp")]
        public long Timestamp { get; set; }

        [DataMember(Name = "open")]
        public double Open { get; set; }

        [DataMember(Name = "high")]
        public double High { get; set; }

        [DataMember(Name = "low")]
        public double Low { get; set; }

        [DataMember(Name = "close")]
        public double Close { get; set; }

        [DataMember(Name = "volume")]
        public double Volume { get; set; }
    }
}
