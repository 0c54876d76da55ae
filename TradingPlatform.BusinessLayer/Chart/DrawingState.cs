namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>The edit state of a drawing.</summary>
public enum DrawingState
{
    Normal,
    Locked,
    Deleted,
}
