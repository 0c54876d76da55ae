/*
 * Chart command that asks the chart to open the indicator lookup. It is hidden on DOM surface and
 * TPO charts, and after Dispose its null-conditional Execute does nothing.
 */
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class OpenIndicatorsLookupChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool Visible
    {
        get
        {
            TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart = _chart;
            // A null chart hides the item; otherwise only the two excluded chart types hide it.
            if (chart != null && !(chart is DomSurfaceChart) && !(chart is TPOChart))
            {
                return true;
            }
            return false;
        }
    }

    public bool Enabled => _chart != null;

    public string VisualName => Strings.AddIndicatorCaption();

    public OpenIndicatorsLookupChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        _chart?.CallIndicatorLookupRequested();
    }

    public void Dispose()
    {
        _chart = null;
    }
}
