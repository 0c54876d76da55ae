/*
 * Adds a copy of one indicator to the chart. Execute asks the core indicator registry for a new
 * indicator with the source's key, assigns it the source's settings, and adds it to the chart. Any
 * exception raised in these steps is logged at error level rather than passed to the caller.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class DuplicateIndicatorChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private ChartIndicatorRenderer _renderer;

    public bool Visible
    {
        get
        {
            if (_chart != null)
            {
                ChartIndicatorRenderer chartIndicatorRenderer = _renderer;
                // Shown only when the renderer allows duplication and still has an indicator.
                // Enabled checks only that the chart and renderer references are still held.
                if (chartIndicatorRenderer != null && chartIndicatorRenderer.AllowDuplicate && chartIndicatorRenderer.Indicator != null)
                {
                    return true;
                }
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

    public string VisualName => Strings.DuplicateCaption();

    public DuplicateIndicatorChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, ChartIndicatorRenderer renderer)
    {
        _chart = chart;
        _renderer = renderer;
    }

    public void Execute()
    {
        try
        {
            Indicator indicator = _renderer.Indicator;
            Indicator indicator2 = Core.Instance.Indicators.CreateIndicator(indicator.Key);
            indicator2.Settings = indicator.Settings;
            // The copy takes the source renderer's current visibility, so duplicating a hidden
            // indicator yields a hidden copy.
            _chart.AddIndicator(indicator2, false, null, false, _renderer.Visible);
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error);
        }
    }

    public void Dispose()
    {
        _chart = null;
        _renderer = null;
    }
}
