// Chart centre: the power-trades renderer's area source is the repository's obfuscated source 냣.PowerTradesAreaSource
// (src/_/PowerTradesAreaSource.cs: loads the power-trades history of one item's settings, keeps its areas, draws them and their info);
// here under the names the renderer calls it by.
using System;
using System.Drawing;
using PowerTradesSelection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class PowerTradesAreaDataSource : 냣.PowerTradesAreaSource
    {
        public PowerTradesAreaDataSource(Chart chart, PowerTradesRendererItemSettings settings)
            : base(chart, settings)
        {
        }

        /// <summary>The order-book levels a new live area's Level2 ratio is measured against.</summary>
        public Func<(Level2Item[], Level2Item[])> GetLevel2Items
        {
            set => this.낒넄냥 = value;
        }

        public void OnNewAreaAdded(Action<PowerTradesArea> handler) => this.OnPowerTradesAreaAdded += handler;

        public void OnClearAll(Action<int> handler) => this.OnCollectionChanged += handler;

        public void OnVisibilityChanged(Action handler) => this.FiltersChanged += handler;

        public void RemoveVisibilityChangedHandler(Action handler) => this.FiltersChanged -= handler;

        /// <summary>Draws the areas on screen; gives the one under the mouse nearest its centre.</summary>
        public void Draw(Graphics graphics, ChartWindow window, out AreaWithRadius hoveredArea) => this.낿(graphics, window, out hoveredArea);

        /// <summary>Draws the info box of the hovered area.</summary>
        public void Draw(Graphics graphics, PowerTradesArea area, ChartWindow window) => this.낿(graphics, area, window);

        public void ClearAllAreas() => this.냯();

        /// <summary>Loads the areas anew (a running load is cancelled).</summary>
        public void TryDeferredUpdate() => this.낰();

        public void Highlight(DateTime time) => this.낿(time);
    }
}
