using System;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    /// <summary>
    /// Last trade vizualization scalper column type
    /// </summary>
    [Flags]
    public enum RecentCumulativeLevelType
    {
        /// <summary>
        /// Bit flags, so values combine, e.g. Ask | Bid = 6.
        /// </summary>
        Last = 1,
        Ask = 2,
        Bid = 4,
        // 046's DOM trader panel: the recent bid and ask columns together
        MaxRecentAskBidCumulative = Ask | Bid
    }
}
