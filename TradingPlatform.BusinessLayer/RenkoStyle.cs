namespace TradingPlatform.BusinessLayer;

/// <summary>How Renko bricks are built: from the bars' highs and lows or from their closes, plainly or inverted.</summary>
public enum RenkoStyle
{
    LowToHigh,
    HighToLowCloseBased,
    InvertLowHigh,
    InvertCloseBased,
}
