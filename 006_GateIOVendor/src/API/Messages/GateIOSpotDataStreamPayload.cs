namespace GateIOVendor.API.Messages
{
    using Newtonsoft.Json;

    using GateIOVendor.API.Spot;

    /// <summary>
    /// Authentication data which is sent to the WebSocket server.
    /// </summary>
    internal struct GateIOAuthentication
    {
        private string method;
        /// <summary>
        /// Gets the method.
        /// </summary>
        /// <value>
        /// The method.
        /// </value>
        [JsonProperty("method")]
        public string Method
        {
            // Readonly getters let the properties be read through readonly references without a
            // defensive copy of the struct.
            readonly get => method;
            private set => method = value;
        }

        private string key;
        /// <summary>
        /// Gets the key.
        /// </summary>
        /// <value>
        /// The key.
        /// </value>
        [JsonProperty("KEY")]
        public string Key
        {
            readonly get => key;
            private set => key = value;
        }

        private string sign;
        /// <summary>
        /// Gets the signed text.
        /// </summary>
        /// <value>
        /// The signed text.
        /// </value>
        [JsonProperty("SIGN")]
        public string Sign
        {
            readonly get => sign;
            private set => sign = value;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="GateIOAuthentication"/> struct.
        /// </summary>
        /// <param name="method">The method.</param>
        /// <param name="apiKey">The apikey.</param>
        /// <param name="signature">The signed payload.</param>
        public GateIOAuthentication(string method, string apiKey, string signature)
        {
            this.Method = method;
            this.Key = apiKey;
            this.Sign = signature;
        }
    }

    /// <summary>
    /// Payload of a spot data stream message.
    /// </summary>
    internal class GateIOSpotDataStreamPayload
    {
        /// <summary>
        /// Time is in seconds and TimeMS in milliseconds for the same moment.
        /// </summary>
        private long time;
        [JsonProperty("time")]
        public long Time { get => time; set => time = value; }

        private long timeMS;
        [JsonProperty("time_ms")]
        public long TimeMS { get => timeMS; set => timeMS = value; }

        private string channel;
        [JsonProperty("channel")]
        public string Channel { get => channel; set => channel = value; }

        private string streamEvent;
        [JsonProperty("event")]
        public string Event { get => streamEvent; set => streamEvent = value; }

        /// <summary>
        /// Null when the message carries no "result" array.
        /// </summary>
        private GateIOSpotTicker[] data;
        /// <summary>
        /// Gets a list of the array.
        /// </summary>
        /// <value>
        /// The list.
        /// </value>
        [JsonProperty("result")]
        public GateIOSpotTicker[] Data { get => data; set => data = value; }
    }
}
