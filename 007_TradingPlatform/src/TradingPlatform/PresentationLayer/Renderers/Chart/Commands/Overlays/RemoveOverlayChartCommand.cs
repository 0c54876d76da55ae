/*
 * Removes one overlay from the chart it belongs to, taking that chart from the overlay itself. The
 * item is visible and enabled only while the overlay still references a chart.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class RemoveOverlayChartCommand : IChartCommand
{
    private ChartOverlay _overlay;

    public bool Visible => _overlay?.Chart != null;

    public bool Enabled => _overlay?.Chart != null;

    public string VisualName => Strings.RemoveCaption();

    public RemoveOverlayChartCommand(ChartOverlay overlay)
    {
        _overlay = overlay;
    }

    public void Execute()
    {
        _overlay.Chart.RemoveOverlay(_overlay);
    }

    public void Dispose()
    {
        _overlay = null;
    }
}
