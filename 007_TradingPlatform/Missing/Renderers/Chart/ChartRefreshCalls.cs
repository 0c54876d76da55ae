// Chart centre: what the chart's refresh (RefreshChart) asks of its renderers and series after a reload,
// written from that caller: the drawings' views rebuilt on the new history, the end-of-bar panel moved to it, the
// main series' cash item events attached again (they were detached when the refresh began).
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class ChartToolRenderer
    {
        /// <summary>The label of the drawings' redo action, in the interface's language.</summary>
        public ToolActionLabel Redo { get; } = new ToolActionLabel("Redo");

        /// <summary>The views are made again from the chart's drawings of the symbol (on the reloaded history).</summary>
        public void OnDataReload() => this.RepopulateTools();

        /// <summary>Each view updates what it computes from the history at once (as on a timer tick).</summary>
        public void ForceRecalculate() => this.TickAsync();

        /// <summary>The views' periodic update starts again from now.</summary>
        public void ResetTimer() => this.TickAsync();
    }

    /// <summary>A label of a tool action, localized when the language changes.</summary>
    public sealed class ToolActionLabel : ILocalizable
    {
        private readonly string key;

        public ToolActionLabel(string key)
        {
            this.key = key;
            this.Localize();
        }

        public string Text { get; private set; }

        public void Localize() => this.Text = BusinessLayer.loc._(this.key);
    }

    public partial class ChartEndOfBarRenderer
    {
        /// <summary>Moves the panel's new-bar subscription to the chart's reloaded history.</summary>
        public void OnDataReload()
        {
            if (this.chart?.MainCashItemSeries != null)
                this.ReplaceCacheItemSeries(this.chart.MainCashItemSeries);
        }

        /// <summary>The panel is drawn again with the chart.</summary>
        public void SetDirty() => this.chart?.RedrawBuffer();
    }

    public partial class ChartCashItemSeries
    {
        /// <summary>Attaches the cash item's expand and quote events again (the pair of DisableCashItemEvents).</summary>
        public void EnableCashItemEvents()
        {
            if (cashItem != null)
            {
                cashItem.HistoryExpanded -= OnHistoryExpanded;
                cashItem.QuoteProcessed -= OnQuoteProcessed;
                cashItem.HistoryExpanded += OnHistoryExpanded;
                cashItem.QuoteProcessed += OnQuoteProcessed;
            }
        }
    }
}
