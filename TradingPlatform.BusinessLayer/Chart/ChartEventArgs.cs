namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A change of a chart (its settings or its account); Account is the chart's account after the change.</summary>
public class ChartEventArgs : EventArgs
{
    public Account Account { get; set; }
}
