namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>How a drawing's points are placed with the mouse: by clicks, one point each, or in one stroke (press, drag, release).</summary>
public enum DrawingCreationType
{
    TwoPoint,
    SingleStroke,
}
