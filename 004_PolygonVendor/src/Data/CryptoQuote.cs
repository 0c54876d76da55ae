/*
 * Holds the ask price, bid price and exchange of a crypto quote, on top of the timestamp inherited
 * from LastTick.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class CryptoQuote : LastTick
    {
        [DataMember(Name = "ask")]
        public double AskPrice { get; set; }
        [DataMember(Name = "bid")]
        public double BidPrice { get; set; }
        [DataMember(Name = "exchange")]
        public int Exchange { get; set; }
    }
}
