/*
 * Shows or hides trades on the chart's trading tools renderer. An optional visibility value given
 * at construction is applied as-is; without one, Execute inverts the current ShowTrades. IsActive
 * reflects ShowTrades, and IsActive, Visible and Enabled read false once the chart or renderer is
 * missing.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;

public class SetTradesVisibilityChartCommand : IChartCommand, ICheckable
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private readonly bool? _visibility;

    public bool IsActive => _chart?.EvnorixChartTradingToolsRenderer?.ShowTrades ?? false;

    public bool Visible => _chart?.EvnorixChartTradingToolsRenderer != null;

    public bool Enabled => _chart?.EvnorixChartTradingToolsRenderer != null;

    public string VisualName => Strings.ShowTradesCaption();

    public SetTradesVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, bool? visibility = null)
    {
        _chart = chart;
        _visibility = visibility;
    }

    public void Execute()
    {
        // Example: a null visibility with trades hidden sets ShowTrades to true, and a fixed true
        // leaves already shown trades shown.
        bool flag = _visibility ?? (!_chart.EvnorixChartTradingToolsRenderer.ShowTrades);
        SetShowTrades(flag);
    }

    private void SetShowTrades(bool show)
    {
        _chart.EvnorixChartTradingToolsRenderer.ShowTrades = show;
    }

    public void Dispose()
    {
        _chart = null;
    }
}
