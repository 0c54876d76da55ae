using System.Drawing;

namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>One window (pane) of a chart: its client area and the converter between its pixels and time/price.</summary>
public partial interface IChartWindow
{
    Rectangle ClientRectangle { get; }
    IChartWindowCoordinatesConverter CoordinatesConverter { get; }
}
