/*
 * Checkable command, built per overlay, that makes its overlay the chart's active overlay. It
 * shows as checked when that overlay is already active, and its caption is the overlay symbol's
 * name.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class SetActiveOverlayChartCommand : IChartCommand, ICheckable
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private ChartOverlay _overlay;

    public bool IsActive
    {
        get
        {
            // The object cast makes this a reference comparison, so only this exact overlay
            // instance counts as active.
            if (_chart != null && _overlay != null && (object)_chart.ActiveOverlay == _overlay)
            {
                return true;
            }
            return false;
        }
    }

    public bool Visible
    {
        get
        {
            if (_chart != null)
            {
                return _overlay != null;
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
                return _overlay != null;
            }
            return false;
        }
    }

    /// <summary>
    /// Null when the overlay or its symbol is missing, for example after Dispose.
    /// </summary>
    public string VisualName => _overlay?.Symbol?.Name;

    public SetActiveOverlayChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, ChartOverlay overlay)
    {
        _chart = chart;
        _overlay = overlay;
    }

    public void Execute()
    {
        _chart.ActiveOverlay = _overlay;
    }

    public void Dispose()
    {
        _chart = null;
        _overlay = null;
    }
}
