/*
 * Paged symbol list reply built on ResponseBase: result count, next-page URL, request id and the
 * PolygonSymbol results, each bound by its JSON key.
 */
using PolygonVendor.RestApi;
using System.Runtime.Serialization;

namespace PolygonVendor
{
    [DataContract]
    internal class SymbolsResponse:ResponseBase
    {
        [DataMember(Name = "count")]
        public int Count { get; set; }

        [DataMember(Name = "next_url")]
        public string NextUrl { get; set; }

        [DataMember(Name = "request_id")]
        public string RequestId { get; set; }

        [DataMember(Name = "results")]
        public PolygonSymbol[] Results { get; set; }
    }
}
