// The common part of the exchange's REST answers (success, code, message, the formatted error) is the part's
// ClientResultData: WooXConnector.SendRequest and the trading client set its Message for a request that failed on the way.
global using WooXResponseBase = Unbroken.WooXVendor.ClientResultData;
global using WooXResponseData = Unbroken.WooXVendor.ClientResultData;
using System.Collections.Generic;
using Newtonsoft.Json;
using WooXVendor.Common;

namespace WooXVendor
{
    /// <summary>A REST answer carrying its result (the part's reply shape: under data, or rows, holding, application).</summary>
    internal class WooXRestResponse<T> : Unbroken.WooXVendor.ClientGetOrderBaseData<T>
    {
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
