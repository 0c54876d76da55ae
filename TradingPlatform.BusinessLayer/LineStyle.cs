namespace TradingPlatform.BusinessLayer;

/// <summary>How an indicator line is drawn.</summary>
public enum LineStyle
{
    Solid,
    Dash,
    Dot,
    DashDot,
    Histogram,
    Points,
    Columns,
    Custom1,
    Custom2,
    Custom3,
    Dotted = Dot,
}
