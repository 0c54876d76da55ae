namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>The chart an indicator is shown on: its windows, bar width, sessions and time zone.</summary>
public interface IChart
{
    IChartWindow MainWindow { get; }
    IChartWindow[] Windows { get; }
    int BarsWidth { get; }
    ISessionsContainer CurrentSessionContainer { get; }
    TimeZone CurrentTimeZone { get; }
}
