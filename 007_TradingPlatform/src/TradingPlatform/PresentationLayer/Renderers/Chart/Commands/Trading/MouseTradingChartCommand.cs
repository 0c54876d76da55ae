/*
 * Checkable, long-running chart command that switches mouse trading on or off. Execute applies the
 * fixed value given at construction, or inverts the chart's current state when none was given.
 * CancelExecuting turns mouse trading off and returns true for every reason except a right-button
 * click, which leaves it running and returns false.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading;

public class MouseTradingChartCommand : ILongRunningChartCommand, ICheckable
{
    private Chart _chart;
    private readonly bool? _value;

    public MouseTradingChartCommand(Chart chart, bool? value = null)
    {
        _chart = chart;
        _value = value;
    }

    /// <summary>
    /// IsActive reads the renderer's QuickOEMode rather than MouseTradingEnabled and is false when
    /// the chart is null.
    /// </summary>
    public bool IsActive => _chart is { EvnorixChartTradingToolsRenderer.QuickOEMode: true };

    public bool Visible => _chart is not null;

    public bool Enabled => _chart is { HasCorrectData: true };

    public string VisualName => ResLocalizer.LocalizedResourcePluginTradingQuickOE;

    /// <summary>
    /// The key is the command's runtime type, so all instances of this command share one key.
    /// </summary>
    public object Key => this.GetType();

    public void Execute()
    {
        var value = _value ?? !_chart.MouseTradingEnabled;
        _chart.MouseTradingEnabled = value;
    }

    public bool CancelExecuting(CancelReason reason)
    {
        if (reason == CancelReason.MouseRightButtonClick)
        {
            return false;
        }

        _chart.MouseTradingEnabled = false;
        return true;
    }

    public void Dispose() => _chart = null;
}
