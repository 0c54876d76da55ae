/*
 * Toggles every indicator renderer on a chart as a group, treating the first renderer's visibility
 * as the shared state. IsActive reads that state, and Execute inverts it and writes the result to
 * all renderers. One call therefore makes a mixed set uniform.
 */
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class AllIndicatorsVisibilityChartCommand : IChartCommand, ICheckable
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    /// <summary>
    /// An empty indicator list reads as unchecked, because FirstOrDefault yields null.
    /// </summary>
    public bool IsActive => _chart.IndicatorRenderers.FirstOrDefault()?.Visible ?? false;

    public bool Visible
    {
        get
        {
            // Requires a tools renderer and excludes TPO and DOM surface charts.
            if (_chart?.ToolsRenderer != null && !(_chart is TPOChart) && !(_chart is DomSurfaceChart))
            {
                return true;
            }
            return false;
        }
    }

    public bool Enabled => _chart.IndicatorRenderers.Count > 0;

    public string VisualName => Strings.AllIndicatorsCaption();

    public AllIndicatorsVisibilityChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        // Requires at least one renderer, as Enabled reports, since First() throws on an empty
        // list. Example: renderers visible, hidden, visible. The first is visible, so all three
        // become hidden.
        bool visible = !_chart.IndicatorRenderers.First().Visible;
        foreach (ChartIndicatorRenderer indicatorRenderer in _chart.IndicatorRenderers)
        {
            indicatorRenderer.Visible = visible;
        }
    }

    public void Dispose()
    {
        _chart = null;
    }
}
