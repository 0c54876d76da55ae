// Volume profile: the profile contents' and cluster cells' custom level colouring is the
// repository's VolumeProfileColoring (src/_/VolumeProfileColoring.cs); this names it as its callers do
// (VolumeProfileContentSettings, VolumeProfileRenderer, ClusterChartRenderer).
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    internal partial class CustomColoringManager : 냣.VolumeProfileColoring
    {
        /// <summary>The value of the level a value reaches (NaN below all levels).</summary>
        public double GetCustomColoringLevel(long time, double value, double max, int side) => this.GetLevelValue(time, value, max, side);

        public Color GetLevelColor(long time, double value, double max, int side) => this.GetBackgroundBrush(time, value, max, side).Color;

        public new MultiModeBrush GetTextColor(long time, double value, double max, int side) => this.GetTextBrush(time, value, max, side);

        /// <summary>The checked level bands of the current field (from a level's value to the next one's; the last to 100).</summary>
        public IEnumerable<BinnedRectangle> GetBinnedRectangles()
        {
            var levels = this.GetLevelItems().OfType<냣.ColoringLevelItem>().Select(i => i.Level).Where(l => l != null && l.IsChecked).OrderBy(l => l.Value).ToList();
            for (int i = 0; i < levels.Count; i++)
                yield return new BinnedRectangle(levels[i].Value, i + 1 < levels.Count ? levels[i + 1].Value : 100, levels[i].LeftColor);
        }
    }
}
