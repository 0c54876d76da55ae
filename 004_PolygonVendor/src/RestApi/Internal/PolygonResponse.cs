/*
 * Base contract holding a reply's status string; its KnownType entries let data contract
 * serializers accept four derived reply types in its place.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.RestApi.Internal;

[DataContract]
[KnownType(typeof(SnapshotResponse))]
[KnownType(typeof(TickersResponse))]
[KnownType(typeof(LastTradeResponse))]
[KnownType(typeof(MarketStatusResponse))]
internal class PolygonResponse
{
    [DataMember(Name = "status")]
    public string Status { get; set; }
}
