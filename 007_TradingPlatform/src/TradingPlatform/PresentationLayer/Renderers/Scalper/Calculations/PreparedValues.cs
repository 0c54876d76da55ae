/*
 * Bundles the running trade totals that a calculation prepares: one for last trades and one each
 * for the ask and bid sides. The ask and bid totals also carry a NeedToReset flag, which a reset
 * or a new trade clears. ChangedLevels records which levels changed.
 */
using TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations.Resettable;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations
{
    internal class PreparedValues
    {
        public RecentFilledData Last { get; }
        public RecentFilledDataHasNeedToResetFlag Ask { get; }
        public RecentFilledDataHasNeedToResetFlag Bid { get; }
        /// <summary>
        /// This is not set in the constructor, so it starts at the enum's default value.
        /// </summary>
        public RecentCumulativeLevelType ChangedLevels { get; internal set; }

        public PreparedValues()
        {
            Ask = new RecentFilledDataHasNeedToResetFlag();
            Bid = new RecentFilledDataHasNeedToResetFlag();
            Last = new RecentFilledData();
        }
    }
}
