using WooXVendor.API;

namespace WooXVendor
{
    /// <summary>
    /// The inner vendor WooXVendor.Connect creates and forwards to: the part's trading vendor (same constructor) over
    /// the market data vendor.
    /// </summary>
    internal class WooXInternalVendor : WooXTradingVendor
    {
        public WooXInternalVendor(WooXApiClient apiClient, WooXPnlBasisPriceType pnlBasisPriceType, WooXPnlPercentCalculationType pnlPercentCalculationType, string connectionName = null)
            : base(apiClient, pnlBasisPriceType, pnlPercentCalculationType, connectionName)
        {
        }
    }
}
