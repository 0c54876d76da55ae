/*
 * Converts between screen coordinates and chart data on both axes, and between bar indexes, time
 * and screen X. GetScreenYFast also takes a bottom edge.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{    
    public interface IPointsConverter
    {
        double GetDataX(double x);
        double GetDataY(double y);
        double GetScreenX(double timeX, PointConverterSettings settings = null);
        double GetScreenY(double priceY);
        double GetScreenYFast(double priceY, int bottom);
        double GetBarIndex(double timeX);
        double GetBarIndexByScreenX(double screenX);
        double GetScreenX(int barIndex);
    }
}
