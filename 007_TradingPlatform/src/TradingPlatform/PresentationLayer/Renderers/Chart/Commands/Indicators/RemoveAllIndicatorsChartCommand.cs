/*
 * Removes every indicator from a chart in one action. The item is hidden on DOM surface and TPO
 * charts and after Dispose, and enabled only when at least one indicator renderer exists.
 */
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class RemoveAllIndicatorsChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool Visible
    {
        get
        {
            if (_chart != null && !(_chart is DomSurfaceChart) && !(_chart is TPOChart))
            {
                return true;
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
                // An empty renderer list leaves the item visible but disabled, rather than hiding
                // it.
                return _chart.IndicatorRenderers.Any();
            }
            return false;
        }
    }

    public string VisualName => Strings.RemoveAllCaption();

    public RemoveAllIndicatorsChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        // The true argument goes straight to the chart's RemoveAllIndicators, which defines its
        // effect.
        _chart.RemoveAllIndicators(true);
    }

    public void Dispose()
    {
        _chart = null;
    }
}
