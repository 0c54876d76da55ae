/*
 * Reply to a stream request: "id" fills RequestId and "error" fills Error, which stays null when
 * the key is absent.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Streams
{
    [DataContract]
    public class BinanceStreamConnectorResponse
    {
        [DataMember(Name = "id")]
        public long RequestId { get; set; }

        [DataMember(Name = "error")]
        public BinanceStreamConnectorError Error { get; set; }
    }
}
