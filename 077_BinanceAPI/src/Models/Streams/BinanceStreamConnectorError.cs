using System.Runtime.Serialization;

namespace BinanceAPI.Models.Streams
{
    /// <summary>
    /// Error part of a WebSocket reply ({"code":2,"msg":"Invalid request"}).
    /// </summary>
    [DataContract]
    public class BinanceStreamConnectorError
    {
        [DataMember(Name = "code")]
        public int Code { get; set; }

        [DataMember(Name = "msg")]
        public string Message { get; set; }

        public override string ToString()
        {
            return $"{Code}: {Message}";
        }
    }
}
