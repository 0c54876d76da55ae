/*
 * Pairs a symbol with an array of trade ticks, on top of PolygonCryptoResponse.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class PolygonCryptoTicks : PolygonCryptoResponse
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }
        /// <summary>
        /// The global:: prefix resolves the RestApi type from the root namespace, whatever names
        /// exist inside PolygonVendor.Data.
        /// </summary>
        [DataMember(Name = "ticks")]
        public global::PolygonVendor.RestApi.PolygonTradeTick[] Ticks { get; set; }
    }
}
