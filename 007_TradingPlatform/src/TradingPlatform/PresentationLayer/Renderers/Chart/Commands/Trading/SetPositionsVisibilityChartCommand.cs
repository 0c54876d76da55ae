/*
 * Shows or hides positions on the chart's trading tools renderer. When the command was built
 * without a visibility value, Execute toggles ShowPositions; otherwise it writes the fixed value
 * every time. IsActive mirrors ShowPositions, and the state properties fall back to false when the
 * chart or renderer is null.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;

public class SetPositionsVisibilityChartCommand : IChartCommand, ICheckable
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private readonly bool? _visibility;

    public bool IsActive => _chart?.EvnorixChartTradingToolsRenderer?.ShowPositions ?? false;

    public bool Visible => _chart?.EvnorixChartTradingToolsRenderer != null;

    public bool Enabled => _chart?.EvnorixChartTradingToolsRenderer != null;

    public string VisualName => Strings.ShowPositionsCaption();

    public SetPositionsVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, bool? visibility = null)
    {
        _chart = chart;
        _visibility = visibility;
    }

    public void Execute()
    {
        // Example: a command built with false always hides positions. A command built with null
        // shows them if they are hidden.
        bool flag = _visibility ?? (!_chart.EvnorixChartTradingToolsRenderer.ShowPositions);
        SetShowPositions(flag);
    }

    private void SetShowPositions(bool show)
    {
        _chart.EvnorixChartTradingToolsRenderer.ShowPositions = show;
    }

    public void Dispose()
    {
        _chart = null;
    }
}
