/*
 * Holds an ask-side and a bid-side tracker for one calculation and clears both together. Reset
 * zeroes cumulative values, liquidity change counts and change sizes on each side, then records
 * when the fresh calculation started.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations
{
    internal class CalculationBase
    {
        public OtherSideMarketInfo Ask { get; private set; }
        public OtherSideMarketInfo Bid { get; private set; }
        public DateTime StarCalculationTime { get; private set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public CalculationBase()
        {
            Ask = new OtherSideMarketInfo();
            Bid = new OtherSideMarketInfo();

            // Reset runs only after both sides exist, because it calls into Ask and Bid. It also
            // sets the first start time.
            Reset();
        }

        public void Reset()
        {
            ResetCumulative(); 
            ResetLiquidityChangesCount(); 
            ResetChangeSize();
            // The UTC time is taken after the counters are cleared, so it marks the start of the
            // new calculation period.
            StarCalculationTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        }

        internal void ResetCumulative()
        {
            // Each side's reset sets both the current and the previous value to zero.
            Ask.ResetCumulative();
            Bid.ResetCumulative();
        }

        internal void ResetLiquidityChangesCount()
        {
            Ask.ResetLiquidityChangesCount();
            Bid.ResetLiquidityChangesCount();
        }

        internal void ResetChangeSize()
        {
            Ask.ResetChangeSize();
            Bid.ResetChangeSize();
        }
    }
}
