/*
 * Checkable command that flips the visibility of one indicator renderer and shows as checked while
 * that renderer is visible. After Dispose it is hidden and disabled.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class ChangeIndicatorVisibilityChartCommand : IChartCommand, ICheckable
{
    private ChartIndicatorRenderer _renderer;

    public bool IsActive => _renderer?.Visible ?? false;

    public bool Visible => _renderer != null;

    public bool Enabled => _renderer != null;

    public string VisualName => Strings.VisibilityCaption();

    public ChangeIndicatorVisibilityChartCommand(ChartIndicatorRenderer renderer)
    {
        _renderer = renderer;
    }

    public void Execute()
    {
        _renderer.Visible = !_renderer.Visible;
    }

    public void Dispose()
    {
        _renderer = null;
    }
}
