namespace TradingPlatform.BusinessLayer;

public partial class VariableTick
{
    /// <summary>The range's low end (its left border on the price axis).</summary>
    public double LeftBorder => this.LowPrice;

    /// <summary>The range's high end (its right border on the price axis).</summary>
    public double RightBorder => this.HighPrice;
}
