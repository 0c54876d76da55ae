/*
 * Generic envelope for a stream message: "stream" names the source and "data" fills the typed
 * payload; ToString prints both.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Streams
{
    [DataContract]
    public class BinanceStreamConnectorMessage<TData>
    {
        [DataMember(Name = "stream")]
        public string Stream { get; set; }

        [DataMember(Name = "data")]
        public TData Data { get; set; }

        public override string ToString()
        {
            return $"{Stream} | {Data}";
        }
    }
}
