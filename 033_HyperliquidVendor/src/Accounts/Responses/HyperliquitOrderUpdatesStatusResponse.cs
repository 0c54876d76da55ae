/*
 * Carries the outcome of an order reply as a message and a success flag. The attribute makes
 * Newtonsoft.Json build it through HyperliquidPlaceOrderResponseConverter rather than by mapping
 * properties.
 */
namespace HyperliquidVendor.Accounts.Responses;

using Converters;
using Newtonsoft.Json;

[JsonConverter(typeof(HyperliquidPlaceOrderResponseConverter))]
internal class HyperliquitOrderUpdatesStatusResponse
{
    #region Properties

    /// <summary>
    /// Both setters are private, so these values come only from the constructor.
    /// </summary>
    public string Message { get; private set; }
    public bool IsSuccess { get; private set; }

    #endregion

    public HyperliquitOrderUpdatesStatusResponse(string message, bool isSuccess)
    {
        Message = message;
        IsSuccess = isSuccess;
    }
}
