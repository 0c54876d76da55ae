using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations
{
    /// <summary>
    /// 💥 Data for Calculation class
    /// </summary>
    internal class RecentFilledData
    {
        /// <summary>
        /// Cumulative trades
        /// </summary>
        public double Cumulative { get; private set; } = 0;
        public long LastUpdatedTime { get; set; }


        public RecentFilledData()
        {
            // Starts with a zero cumulative and a last-update time of 0.
            Reset(0);
        }

        internal virtual void Reset(long time)
        {
            Cumulative = 0;
            LastUpdatedTime = time;
        }

        /// <summary>
        /// Adds the size of the trade to the cumulative value
        /// </summary>
        internal virtual void OnTrade(Last trade)
        {
            // Only the trade size is used; the time is not updated here.
            Add(trade.Size);
        }

        internal void Subtract(double size)
        {
            // Clamped at zero: subtracting 7 from a cumulative of 5 gives 0, never a negative
            // volume.
            double remainder = Cumulative - size;
            if (remainder < 0)
                remainder = 0;
            Cumulative = remainder;
        }

        internal void Add(double size)
        {
            Cumulative += size;
        }
    }
}
