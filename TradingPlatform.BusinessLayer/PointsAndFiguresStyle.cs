namespace TradingPlatform.BusinessLayer;

/// <summary>Which prices a point-and-figure chart reads: closes only, or highs and lows.</summary>
public enum PointsAndFiguresStyle
{
    Close,
    HighLow,
}
