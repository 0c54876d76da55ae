using System.Runtime.Serialization;

namespace PolygonVendor.RestApi.Internal;

// Replies of REST calls that PolygonRestClient offers and nothing in the part calls (market status, options, crypto
// quotes). Their fields are in no file; they carry the status every reply has.

[DataContract]
internal class MarketStatusResponse : PolygonResponse
{
}

[DataContract]
internal class OptionContractResponse : PolygonResponse
{
}

[DataContract]
internal class OptionSnapshotResponse : PolygonResponse
{
}

[DataContract]
internal class OptionOpenCloseResponse : PolygonResponse
{
}

[DataContract]
internal class OptionDailyResponse : PolygonResponse
{
}

[DataContract]
internal class CryptoQuotesResponse : PolygonResponse
{
}
