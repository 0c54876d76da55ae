/*
 * Shows or hides orders on the chart's trading tools renderer. A visibility value fixed at
 * construction forces that value on each Execute, while a null value makes Execute toggle the
 * current state. IsActive, Visible and Enabled read false once the chart or that renderer is gone.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;

public class SetOrdersVisibilityChartCommand : IChartCommand, ICheckable
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private readonly bool? _visibility;

    public bool IsActive => _chart?.EvnorixChartTradingToolsRenderer?.ShowOrders ?? false;

    public bool Visible => _chart?.EvnorixChartTradingToolsRenderer != null;

    public bool Enabled => _chart?.EvnorixChartTradingToolsRenderer != null;

    public string VisualName => Strings.ShowOrdersCaption();

    public SetOrdersVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, bool? visibility = null)
    {
        _chart = chart;
        _visibility = visibility;
    }

    public void Execute()
    {
        // Visibility true always sets ShowOrders to true. With visibility null and orders
        // currently shown, it sets ShowOrders to false.
        bool flag = _visibility ?? (!_chart.EvnorixChartTradingToolsRenderer.ShowOrders);
        SetShowOrders(flag);
    }

    private void SetShowOrders(bool show)
    {
        _chart.EvnorixChartTradingToolsRenderer.ShowOrders = show;
    }

    public void Dispose()
    {
        _chart = null;
    }
}
