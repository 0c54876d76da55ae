/*
 * Chart command that scrolls the chart back to its beginning, offered only while the chart is not
 * already there.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;

public class MoveToBeginChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool Visible
    {
        get
        {
            TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart = _chart;
            if (chart != null)
            {
                // Hidden when the chart already reports being at the beginning, and after Dispose.
                // Enabled is fixed at true, so visibility alone gates the item.
                return !chart.IsAtTheBegin;
            }
            return false;
        }
    }

    public bool Enabled => true;

    public string VisualName => Strings.MoveToBeginCaption();

    public MoveToBeginChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        _chart.ToBegin();
    }

    public void Dispose()
    {
        _chart = null;
    }
}
