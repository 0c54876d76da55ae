using System.Runtime.Serialization;

#nullable disable
namespace PolygonVendor.Data
{
    /// <summary>
    /// Lists the closed generic tick batches so a serializer expecting this base type can accept
    /// them.
    /// </summary>
    [KnownType(typeof(PolygonTicksResponse<PolygonTradeMessage>))]
    [KnownType(typeof(PolygonTicksResponse<PolygonQuoteMessage>))]
    [DataContract]
    internal class PolygonDataResponse : PolygonResponse
    {
        public PolygonDataResponse()
        {
        }
    }
}
