// The names the part's request and history classes (src/_/WooXUnofficial.cs, namespace 냭) stand under: the trading
// vendor names them WooXOrderRequest, WooXChildOrderRequest and WooXCancelOrderRequest; they name the
// part's symbol info (WooXSymbol) and execution (IWooXExecution, the trade row being one).
global using WooXOrderRequest = 냭.WooXPlaceOrderRequest;
global using WooXChildOrderRequest = 냭.WooXChildOrder;
global using WooXCancelOrderRequest = 냭.WooXCancelOrderRequest;
global using WooXTrade = 냭.WooXTrade;
global using WooXTransfer = 냭.WooXTransfer;
global using IWooXExecution = WooXVendor.API.IWooXExecution;

namespace 냭
{
    /// <summary>How a stop order executes once triggered (WooXPlaceOrderRequest's stop factories set it; it is not sent).</summary>
    internal enum WooXOrderCombinationType
    {
        StopMarket,
        StopLimit
    }

    /// <summary>The stream answer's shape (WooXWebSocketResponse&lt;T&gt; adds its request id): its result under the stream's data key.</summary>
    internal class WooXWebSocketResponseBase<T>
    {
        [Newtonsoft.Json.JsonProperty("event")]
        public string Event { get; set; }

        [Newtonsoft.Json.JsonProperty("success")]
        public bool Success { get; set; }

        [Newtonsoft.Json.JsonProperty("errorMsg")]
        public string ErrorMessage { get; set; }

        [Newtonsoft.Json.JsonProperty(WooXVendor.Common.Constants.S31)]
        public T Result { get; set; }

        public string FormattedError => this.Success ? null : (this.ErrorMessage ?? this.Event);
    }
}

// Namespaces src/_/WooXUnofficial.cs imports and no file fills (it calls no type of them).
namespace Utils.Common.Logging { }
namespace Utils.Common.Storage { }
