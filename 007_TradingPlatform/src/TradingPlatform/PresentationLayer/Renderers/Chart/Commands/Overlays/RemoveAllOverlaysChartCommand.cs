/*
 * Removes all overlays from a chart in one action. The item is hidden on DOM surface and TPO
 * charts and after Dispose, and enabled only when the chart has at least one overlay.
 */
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class RemoveAllOverlaysChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool Visible
    {
        get
        {
            TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart = _chart;
            if (chart != null && !(chart is DomSurfaceChart) && !(chart is TPOChart))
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
                // An empty overlay list leaves the item visible but disabled.
                return _chart.Overlays.Any();
            }
            return false;
        }
    }

    public string VisualName => Strings.RemoveAllCaption();

    public RemoveAllOverlaysChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        _chart.RemoveAllOverlays();
    }

    public void Dispose()
    {
        _chart = null;
    }
}
