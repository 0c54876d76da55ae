// The order-book (DOM surface) chart as the chart centre's commands and panels use it, written from its callers:
// the repository's own `Renderers/Chart/DomSurface/DomSurfaceChart.cs` stands on the folder's renderers, settings and
// depth renderer, which stand on ~300 absent members of another generation; it is left out with them (the folder's
// history, DomSurfaceHistoricalData, is in).
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    using System;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.LadderView;

    public class DomSurfaceChart : Chart
    {
        /// <summary>Raised after the order book is shown or hidden.</summary>
        public Action ShowOrderBookChanged;

        private bool showOrderBook = true;

        public DomSurfaceChart(INativeWindow window, IGetOrderParameters getOrderParametersObject, IFormattedValueProvider formattedValueProvider)
            : base(window, getOrderParametersObject, formattedValueProvider)
        {
            this.AutoCenter = true;
        }

        /// <summary>Whether the order book is shown beside the price scale; the windows are laid out again on a change.</summary>
        public bool ShowOrderBook
        {
            get => this.showOrderBook;
            set
            {
                this.showOrderBook = value;
                this.windowsContainer?.LayoutWindows();
                this.ShowOrderBookChanged?.Invoke();
            }
        }

        /// <summary>Whether the view keeps the current price centred.</summary>
        public bool AutoCenter { get; set; }
    }
}
