/*
 * Trading session phases, each tagged with a Description attribute holding readable text; None is
 * value 0, the default.
 */
namespace DxFeedVendor.VendorModel
{
    using System.ComponentModel;

    internal enum TradingSessionType
    {
        [Description("")]
        None,
        [Description("No trading")]
        NoTrading,
        [Description("Pre-market")]
        PreMarket,
        [Description("Regular")]
        Regular,
        [Description("Post-market")]
        PostMarket
    }
}
