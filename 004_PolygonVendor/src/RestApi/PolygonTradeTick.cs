/*
 * Maps one trade tick's price, size, exchange, condition codes and time from single-letter keys;
 * PolygonCryptoTicks holds an array of these.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.RestApi
{
    [DataContract]
    public class PolygonTradeTick
    {
        [DataMember(Name = "p")]
        public double Price { get; set; }

        [DataMember(Name = "s")]
        public double Size { get; set; }

        [DataMember(Name = "x")]
        public int Exchange { get; set; }

        [DataMember(Name = "c")]
        public int[] Condition { get; set; }

        [DataMember(Name = "t")]
        public long Time { get; set; }
    }
}
