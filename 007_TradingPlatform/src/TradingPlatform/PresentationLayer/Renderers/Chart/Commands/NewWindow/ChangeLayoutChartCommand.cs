/*
 * Internal chart command that arranges all of the chart's windows. It is visible while both a
 * chart and a window are held, and enabled only when the window's container holds more than one
 * window.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.NewWindow;

internal class ChangeLayoutChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    private ChartWindow _window;

    public bool Visible
    {
        get
        {
            if (_chart != null)
            {
                return _window != null;
            }
            return false;
        }
    }

    public bool Enabled
    {
        get
        {
            if (_chart != null && _window != null)
            {
                // With a single window there is nothing to arrange, so the item shows but is
                // disabled. For example, a second window in the container enables it.
                return _window.WindowsContainer.Windows.Count > 1;
            }
            return false;
        }
    }

    public string VisualName => Strings.ArrangeWindowsCaption();

    public ChangeLayoutChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, ChartWindow window)
    {
        _chart = chart;
        _window = window;
    }

    public void Dispose()
    {
        _chart = null;
        _window = null;
    }

    public void Execute()
    {
        _chart.ArrangeAllWindows();
    }
}
