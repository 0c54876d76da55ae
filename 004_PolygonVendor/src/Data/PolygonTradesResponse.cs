/*
 * Closes the generic stock ticks response over trade messages and adds no members.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    sealed class PolygonTradesResponse : PolygonStockTicksResponse<PolygonTradeMessage>
    {
    }
}
