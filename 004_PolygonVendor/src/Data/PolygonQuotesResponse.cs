/*
 * Closes the generic stock ticks response over quote messages and adds no members.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    sealed class PolygonQuotesResponse : PolygonStockTicksResponse<PolygonQuoteMessage>
    {
    }
}
