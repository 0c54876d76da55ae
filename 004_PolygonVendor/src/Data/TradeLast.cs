/*
 * Wraps the single Trade read from the "last" key, beside the inherited symbol.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class TradeLast : LastTickResponse
    {
        [DataMember(Name = "last")]
        public Trade LastQuote { get; set; }
    }
}
