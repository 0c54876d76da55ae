/*
 * Toggles the main price renderer visibility of all overlays as a group, treating the first
 * overlay as the shared state. IsActive reads that overlay's visibility, and Execute inverts it
 * and writes the result to every overlay, so mixed states become uniform.
 */
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class AllOverlaysVisibilityChartCommand : IChartCommand, ICheckable
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool IsActive => _chart.Overlays.FirstOrDefault()?.MainPriceRenderer.Visible ?? false;

    public bool Visible
    {
        get
        {
            TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart = _chart;
            // Hidden for a null chart and for DOM surface and TPO charts.
            if (chart != null && !(chart is DomSurfaceChart) && !(chart is TPOChart))
            {
                return true;
            }
            return false;
        }
    }

    public bool Enabled => _chart.Overlays.Count > 0;

    public string VisualName => Strings.AllOverlaysCaption();

    public AllOverlaysVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        // Needs at least one overlay, as Enabled reports, because First() throws on an empty list.
        // Example: first overlay hidden, second visible. The inverted value is true, so both end
        // up visible.
        bool visible = !_chart.Overlays.First().MainPriceRenderer.Visible;
        foreach (ChartOverlay overlay in _chart.Overlays)
        {
            overlay.MainPriceRenderer.Visible = visible;
        }
    }

    public void Dispose()
    {
        _chart = null;
    }
}
