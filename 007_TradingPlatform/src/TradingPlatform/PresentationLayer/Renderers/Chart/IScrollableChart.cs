/*
 * A scrollable chart. It exposes its main window, its windows container and the bar counts to the
 * left and right. It can zoom to a rectangle from a start point, and CheckAndSeti1 takes a new
 * value and returns a bool.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IScrollableChart
    {
        bool CheckAndSeti1(double newI1);

        ChartWindow MainWindow
        {
            get;
        }

        int BarsToRight
        {
            get;
        }

        int BarsToLeft
        {
            get;
        }

        void ZoomToRectangle(Rectangle rect, Point startPoint);

        ChartWindowsContainerBase WindowsContainer
        {
            get;
        }
    }
}
