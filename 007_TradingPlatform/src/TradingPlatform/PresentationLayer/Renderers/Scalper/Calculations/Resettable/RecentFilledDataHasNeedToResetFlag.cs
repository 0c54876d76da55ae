namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations.Resettable
{
    /// <summary>
    /// 💥 Data for Calculation class
    /// </summary>
    internal class RecentFilledDataHasNeedToResetFlag : RecentFilledData
    {
        /// <summary>
        /// 💥 Specifies that the data needs to be resetted
        /// </summary>
        public bool NeedToReset { get; set; } = false;

        internal override void Reset(long time)
        {
            // The flag is cleared after the base reset so a reset always leaves the side marked as
            // not needing one.
            base.Reset(time);
            NeedToReset = false;
        }

        internal override void OnTrade(TradingPlatform.BusinessLayer.Last trade)
        {
            base.OnTrade(trade);
            // A new trade on this side cancels any pending reset request before the next check.
            NeedToReset = false;
        }
    }
}
