using System.Collections.Generic;
using Newtonsoft.Json;
using WooXVendor.Common;

namespace WooXVendor
{
    /// <summary>
    /// The common part of the exchange's REST answers: success, its code and message. A failed request (caught in
    /// WooXConnector.SendRequest) sets Message; FormattedError is null for a successful answer.
    /// </summary>
    internal class WooXResponseBase
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("code")]
        public int? Code { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }

        public string FormattedError
        {
            get
            {
                if (this.Success)
                    return null;
                if (this.Code.HasValue)
                    return $"[{this.Code.Value}] {this.Message}";
                return this.Message;
            }
        }
    }

    /// <summary>A REST answer carrying its result under data.</summary>
    internal class WooXRestResponse<T> : WooXResponseBase
    {
        [JsonProperty("data")]
        public T Result { get; set; }
    }

    /// <summary>A request sent over the stream (the adapter waits for the answer carrying its id).</summary>
    internal class WooXWsRequest
    {
        [JsonProperty(Constants.S30)]
        public string Id { get; set; }

        [JsonProperty("event")]
        public string Event { get; set; }

        [JsonProperty("params")]
        public Dictionary<string, object> Params { get; set; }
    }

    /// <summary>The stream's answer to a WooXWsRequest: its result under the stream's data key.</summary>
    internal class WooXWsResponse<T> where T : class
    {
        [JsonProperty(Constants.S30)]
        public string Id { get; set; }

        [JsonProperty("event")]
        public string Event { get; set; }

        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("errorMsg")]
        public string ErrorMessage { get; set; }

        [JsonProperty(Constants.S31)]
        public T Result { get; set; }

        public string FormattedError => this.Success ? null : (this.ErrorMessage ?? this.Event);
    }
}
