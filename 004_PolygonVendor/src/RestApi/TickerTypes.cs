/*
 * Ticker type data, binding the JSON keys types and indexTypes to strings.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.RestApi
{
    [DataContract]
    public class TickerTypes
    {
        [DataMember(Name = "types")]
        public string Types { get; set; }

        [DataMember(Name = "indexTypes")]
        public string IndexTypes { get; set; }
    }
}
