/*
 * Removes a single indicator renderer from the chart the command was built with. Visible and
 * Enabled apply the same test, that both the chart and renderer are still held, so both turn false
 * after Dispose.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class RemoveIndicatorChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private ChartIndicatorRenderer _renderer;

    public bool Visible
    {
        get
        {
            if (_chart != null)
            {
                return _renderer != null;
            }
            return false;
        }
    }

    public bool Enabled
    {
        get
        {
            if (_chart != null)
            {
                return _renderer != null;
            }
            return false;
        }
    }

    public string VisualName => Strings.RemoveCaption();

    public RemoveIndicatorChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, ChartIndicatorRenderer renderer)
    {
        _chart = chart;
        _renderer = renderer;
    }

    public void Execute()
    {
        // Both flags are passed as true, and their meaning is defined by the chart's
        // RemoveIndicator.
        _chart.RemoveIndicator(_renderer, true, true);
    }

    public void Dispose()
    {
        _chart = null;
        _renderer = null;
    }
}
