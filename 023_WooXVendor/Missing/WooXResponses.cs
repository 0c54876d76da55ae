// The common part of the exchange's REST answers (success, code, message, the formatted error) is the part's
// ClientResultData: WooXConnector.SendRequest and the trading client set its Message for a request that failed on the way.
global using WooXResponseBase = Unbroken.WooXVendor.ClientResultData;
global using WooXResponseData = Unbroken.WooXVendor.ClientResultData;
// A request sent over the stream (the adapter waits for the answer carrying its id) is the part's WooXWebSocketRequest.
global using WooXWsRequest = 냭.WooXWebSocketRequest;
// A token of the exchange's assets list (WooXConnector.GetAssets) is the part's ClientGetAssetsData.
global using WooXAsset = Unbroken.WooXVendor.ClientGetAssetsData;

namespace WooXVendor
{
    /// <summary>A REST answer carrying its result (the part's reply shape: under data, or rows, holding, application).</summary>
    internal class WooXRestResponse<T> : Unbroken.WooXVendor.ClientGetOrderBaseData<T>
    {
    }

    /// <summary>The stream's answer to a request (the part's WooXWebSocketResponse: its result under the stream's data key).</summary>
    internal class WooXWsResponse<T> : 냭.WooXWebSocketResponse<T> where T : class
    {
    }
}
