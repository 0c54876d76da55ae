using WooXVendor.API;

namespace WooXVendor
{
    /// <summary>
    /// The inner vendor WooXVendor.Connect creates and forwards to. The part's trading vendor (WooXTradingVendor, same
    /// constructor) is left out of this build, so the inner vendor is the market data vendor under the connection's name.
    /// </summary>
    internal class WooXInternalVendor : WooXMarketDataVendor
    {
        public WooXInternalVendor(WooXApiClient apiClient, WooXPnlBasisPriceType pnlBasisPriceType, WooXPnlPercentCalculationType pnlPercentCalculationType, string connectionName = null)
            : base(apiClient)
        {
            this.ConnectionName = connectionName;
        }
    }
}
