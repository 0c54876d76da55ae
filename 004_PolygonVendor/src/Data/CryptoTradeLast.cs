/*
 * Carries the last crypto trade under "last" and its average under "lastAverage", beside the
 * inherited symbol.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class CryptoTradeLast : LastTickResponse
    {
        [DataMember(Name = "last")]
        public CryptoTrade LastQuote { get; set; }

        [DataMember(Name = "lastAverage")]
        public CryptoTradeLastAverage LastAverage { get; set; }
    }
}
