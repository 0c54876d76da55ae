/*
 * Checkable command that flips the visibility of one overlay's main price renderer. IsActive,
 * Visible and Enabled all read false once the overlay or its main price renderer is null.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class ChangeOverlayVisibilityChartCommand : IChartCommand, ICheckable
{
    private ChartOverlay _overlay;

    public bool IsActive => _overlay?.MainPriceRenderer?.Visible ?? false;

    public ChangeOverlayVisibilityChartCommand(ChartOverlay overlay)
    {
        _overlay = overlay;
    }

    public bool Visible => _overlay?.MainPriceRenderer != null;

    public bool Enabled => _overlay?.MainPriceRenderer != null;

    public string VisualName => Strings.VisibilityCaption();

    public void Execute()
    {
        _overlay.MainPriceRenderer.Visible = !_overlay.MainPriceRenderer.Visible;
    }

    public void Dispose()
    {
        _overlay = null;
    }
}
