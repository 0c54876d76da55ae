/*
 * Holds the cell size used by the stack-panel layout, which defaults to 90 by 90 pixels, between
 * the scrolling base and the concrete cell renderer.
 */
namespace MarketHeatMapPanel.Renderers.CellRenderer
{
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;
    using MarketHeatMapPanel.Renderers.Common;

    class ToolBarSortedStackPanelRenderer : ScrollableRenderer
    {
        public int CellWidth { get; set; }
        public int CellHeight { get; set; }

        public ToolBarSortedStackPanelRenderer(INativeWindow window) : base(window)
        {
            CellWidth = 90;
            CellHeight = 90;
        }
    }
}
