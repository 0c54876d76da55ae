/*
 * Holds the deserialized form of a streaming socket message, which can carry any mix of response,
 * notify, data and snapshot arrays. Responses pair service, request id and command with a coded
 * result, and notifications carry a heartbeat. Data and snapshot entries share one shape whose
 * content stays a raw JArray.
 */
using Newtonsoft.Json.Linq;

namespace TDAmeritradeVendor
{
    public sealed class SocketMessage
    {
        public SocketResponce[] response { get; set; }
        public Notify[] notify { get; set; }
        public DataBase[] data { get; set; }
        public DataBase[] snapshot { get; set; }
    }
    public sealed class SocketResponce
    {
        public string service { get; set; }
        public string requestid { get; set; }
        public string command { get; set; }
        public long timestamp { get; set; }
        public ResponceContent content { get; set; }
    }

    public sealed class ResponceContent
    {
        public SocketResponceCodes code { get; set; }
        public string msg { get; set; }
    }

    public sealed class Notify
    {
        public string heartbeat { get; set; }
    }

    public class DataBase
    {
        public string service { get; set; }
        public string command { get; set; }
        public long timestamp { get; set; }
        public JArray content { get; set; }
    }
}
