/*
 * Wraps the single Quote read from the "last" key, beside the inherited symbol.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class QuoteLast : LastTickResponse
    {
        [DataMember(Name = "last")]
        public Quote LastQuote { get; set; }
    }
}
