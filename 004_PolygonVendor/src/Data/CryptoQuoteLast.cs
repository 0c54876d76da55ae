/*
 * Wraps the single CryptoQuote read from the "last" key, beside the inherited symbol.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class CryptoQuoteLast : LastTickResponse
    {
        [DataMember(Name = "last")]
        public CryptoQuote LastQuote { get; set; }
    }
}
