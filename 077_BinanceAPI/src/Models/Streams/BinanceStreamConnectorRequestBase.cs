using System.Runtime.Serialization;

namespace BinanceAPI.Models.Streams
{
    /// <summary>
    /// A WebSocket request ({"method":..., "id":...}); the adapter numbers each one and matches the
    /// reply by Id. BinanceStreamConnectorRequest&lt;TParams&gt; adds the params.
    /// </summary>
    [DataContract]
    public class BinanceStreamConnectorRequest
    {
        [DataMember(Name = "method")]
        public string Method { get; set; }

        [DataMember(Name = "id")]
        public long Id { get; set; }

        public override string ToString()
        {
            return $"{Id} | {Method}";
        }
    }
}
