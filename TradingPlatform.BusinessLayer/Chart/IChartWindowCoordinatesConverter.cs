namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>Converts between a chart window's pixels and times, bar indexes and prices.</summary>
public interface IChartWindowCoordinatesConverter
{
    DateTime GetTime(double x);
    double GetBarIndex(DateTime time);
    double GetChartX(DateTime time);
    double GetChartY(double price);
}
