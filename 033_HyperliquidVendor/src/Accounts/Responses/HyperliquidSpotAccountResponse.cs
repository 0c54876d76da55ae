/*
 * Wraps a spot account reply whose balances array Newtonsoft.Json reads into
 * Internal.HyperliquidPosition elements.
 */
namespace HyperliquidVendor.Accounts.Responses;

using Newtonsoft.Json;

internal class HyperliquidSpotAccountResponse
{
    #region Properties

    [JsonProperty(PropertyName = "balances")]
    public Internal.HyperliquidPosition[] Balances { get; set; }

    #endregion
}
