/*
 * Chart menu command that asks the chart for a screen export. It is visible and enabled only while
 * it still holds a chart, and Dispose releases that chart.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;

public class ExportChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool Visible
    {
        get
        {
            if (_chart == null)
            {
                return false;
            }
            return true;
        }
    }

    public bool Enabled => _chart != null;

    public string VisualName => Strings.ExportCaption();

    public ExportChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        // The null-conditional call makes Execute do nothing once Dispose has cleared the chart.
        _chart?.CallExportScreenRequested();
    }

    public void Dispose()
    {
        _chart = null;
    }
}
