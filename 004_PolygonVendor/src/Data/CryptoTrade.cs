/*
 * Maps a crypto trade's price, size and exchange onto the timestamp inherited from LastTick.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class CryptoTrade : LastTick
    {
        [DataMember(Name = "price")]
        public double Price { get; set; }
        [DataMember(Name = "size")]
        public double Size { get; set; }
        [DataMember(Name = "exchange")]
        public int Exchange { get; set; }
        /// <summary>
        /// With no DataMember attribute, Conditions is not read or written by the data contract
        /// serializer.
        /// </summary>
        public int Conditions { get; set; }
    }
}
