/*
 * Adds typed params, serialized under "params", to the non-generic request base; ToString appends
 * them after the base text.
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Streams
{
    [DataContract]
    public class BinanceStreamConnectorRequest<TParams> : BinanceStreamConnectorRequest
    {
        [DataMember(Name = "params")]
        public TParams Params { get; set; }

        public override string ToString()
        {
            return $"{base.ToString()}, {Params}";
        }
    }
}
