/*
 * Response base with no members of its own; its KnownType attributes let the serializer accept a
 * stock ticks response of trade or quote messages where a PolygonDataResponse is declared.
 */
using System.Runtime.Serialization;

#nullable disable
namespace PolygonVendor.Data
{
    [KnownType(typeof(PolygonStockTicksResponse<PolygonTradeMessage>))]
    [KnownType(typeof(PolygonStockTicksResponse<PolygonQuoteMessage>))]
    [DataContract]
    internal class PolygonDataResponse : PolygonResponse
    {
        public PolygonDataResponse()
        {
        }
    }
}
