using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// One bar's volume analysis with its price levels merged into coarser steps (a number of ticks each); every
    /// step's snapshot is made once and kept.
    /// </summary>
    public class ClusterProcessor
    {
        private readonly VolumeAnalysisData data;
        private readonly double tickSize;
        private readonly Dictionary<int, VolumeAnalysisData> snapshots = new Dictionary<int, VolumeAnalysisData>();

        public ClusterProcessor(VolumeAnalysisData data, double tickSize)
        {
            this.data = data;
            this.tickSize = tickSize;
        }

        /// <summary>The bar's figures with price levels merged by <paramref name="level"/> ticks (a level of 1 or less: as they are).</summary>
        public VolumeAnalysisData CreateAggregatedSnapshot(int level)
        {
            if (this.data == null || level <= 1 || this.tickSize <= 0 || this.data.PriceLevels == null)
                return this.data;
            lock (this.snapshots)
            {
                if (this.snapshots.TryGetValue(level, out var cached))
                    return cached;
                double step = this.tickSize * level;
                var levels = new Dictionary<double, VolumeAnalysisItem>();
                foreach (var pair in this.data.PriceLevels)
                {
                    double price = Math.Round(Math.Floor(pair.Key / step + 1e-9) * step, 10);
                    if (!levels.TryGetValue(price, out var item))
                        levels[price] = item = new VolumeAnalysisItem { MinDelta = pair.Value.MinDelta, MaxDelta = pair.Value.MaxDelta };
                    item.Combine(pair.Value);
                }
                var snapshot = new VolumeAnalysisData { TimeLeft = this.data.TimeLeft, Total = this.data.Total, PriceLevels = levels };
                this.snapshots[level] = snapshot;
                return snapshot;
            }
        }
    }
}
