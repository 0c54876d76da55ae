/*
 * Exposes a chart menu action that asks the chart to start an aggregation change. It keeps a
 * reference to the chart until Dispose clears it. It is shown for every chart except DOM surface
 * and TPO charts.
 */
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;

public class ChangeAggregationChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool Visible
    {
        // A null chart passes both type tests, so the item reports visible after Dispose, while
        // Enabled reports false.
        get
        {
            TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart = _chart;
            if (!(chart is DomSurfaceChart))
            {
                return !(chart is TPOChart);
            }
            return false;
        }
    }

    public bool Enabled => _chart != null;

    public string VisualName => Strings.ChangeAggregationCaption();

    public ChangeAggregationChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        _chart.CallAggregationChangingRequested();
    }

    public void Dispose()
    {
        _chart = null;
    }
}
