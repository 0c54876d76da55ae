/*
 * Ticker type reply built on ResponseBase; its results key holds a single TickerTypes object.
 */
using PolygonVendor.RestApi;
using System.Runtime.Serialization;

namespace PolygonVendor
{
    [DataContract]
    internal class TickerTypesResponse:ResponseBase
    {
        [DataMember(Name = "results")]
        public TickerTypes Results { get; set; }
    }
}
