/*
 * Trading session phases of an instrument; each Description attribute holds a readable label.
 */
using System.ComponentModel;

using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.SessionsManagers.Models
{
    /// <summary>
    /// Represents instrument session type.
    /// </summary>
    enum DxFeedSessionType
    {
        /// <summary>
        /// Default value, as the first member, and the only one whose label is empty.
        /// </summary>
        [Description("")]
        Undefined,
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
