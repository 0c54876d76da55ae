/*
 * Maps a forex quote's ask price, bid price and time from the single-letter keys "a", "b" and "t".
 */
using System.Runtime.Serialization;

namespace PolygonVendor.RestApi
{
    [DataContract]
    public class PolygonForexQuote
    {
        [DataMember(Name = "a")]
        public double AskPrice { get; set; }

        [DataMember(Name = "b")]
        public double BidPrice { get; set; }

        [DataMember(Name = "t")]
        public long Time { get; set; }
    }
}
