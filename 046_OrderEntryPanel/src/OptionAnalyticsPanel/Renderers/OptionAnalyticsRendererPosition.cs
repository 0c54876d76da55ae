/*
 * Holds the grid cell, spans, panel margin and toolbar margin for one panel. The column and margin
 * setters are internal, so only this assembly can change them.
 */
namespace OptionAnalyticsPanel.Renderers
{
    using TradingPlatform.PresentationLayer.Plugins;

    internal class OptionAnalyticsRendererPosition
    {
        public int Row { get; set; }

        public int RowSpan { get; set; }

        public int Column { get; internal set; }

        public int ColumnSpan { get; internal set; }

        public NativeThickness Margin { get; internal set; }

        public NativeThickness ToolbarMargin { get; internal set; }
    }
}
