/*
 * Deserialized news list reply: article count, next-page URL, request id and the array of
 * articles, each bound by its JSON key.
 */
using System.Runtime.Serialization;

namespace PolygonVendor
{

    [DataContract]
    internal sealed class NewsResponse
    {
        [DataMember(Name = "count")]
        public int Count { get; set; }

        [DataMember(Name = "next_url")]
        public string NextUrl { get; set; }

        [DataMember(Name = "request_id")]
        public string RequestId { get; set; }

        [DataMember(Name = "results")]
        public NewsResponseObj[] Results { get; set; }
    }
}
