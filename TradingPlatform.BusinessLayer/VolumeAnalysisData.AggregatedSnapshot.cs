using System;
using System.Collections.Generic;

namespace TradingPlatform.BusinessLayer
{
    // The chart's coarser views of a bar's volume analysis.
    public partial class VolumeAnalysisData
    {
        /// <summary>A copy of the bar's figures with its price levels merged into steps of the given price size (each
        /// level goes to the step at or below its price); a step of zero or less, or no levels: the data as it is.</summary>
        public VolumeAnalysisData CreateAggregatedSnapshot(double step)
        {
            if (step <= 0 || this.PriceLevels == null)
                return this;
            var levels = new Dictionary<double, VolumeAnalysisItem>();
            foreach (var pair in this.PriceLevels)
            {
                double price = Math.Round(Math.Floor(pair.Key / step + 1e-9) * step, 10);
                if (!levels.TryGetValue(price, out var item))
                    levels[price] = item = new VolumeAnalysisItem { MinDelta = pair.Value.MinDelta, MaxDelta = pair.Value.MaxDelta };
                item.Combine(pair.Value);
            }
            return new VolumeAnalysisData { TimeLeft = this.TimeLeft, Total = this.Total, PriceLevels = levels };
        }
    }
}
