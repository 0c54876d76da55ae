// Chart centre: the colour the drawing tools' selection halo and labels' backs take, absent from the chart.
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart
    {
        /// <summary>The back colour of a selected drawing's halo and labels: the theme's primary back colour (the drawings'
        /// default label back, <see cref="DataCacheTool.ThemeChanged"/>).</summary>
        public Color DrawingToolSelectionHaloColor => Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
    }
}
