using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Represents tool for drawing fibonacci price expansion chart element.
/// </summary>
public class FibonacciPriceExpansionDataCacheTool : FibonacciRetracementDataCacheTool
{
    /// <summary>
    /// Returns the type of the Fibonacci price expansion tool.
    /// </summary>
    public override DrawingType Type => DrawingType.FibonacciPriceExpansion;

    /// <summary>
    /// Initializes a new instance of the <see cref="FibonacciPriceExpansionDataCacheTool"/> class.
    /// </summary>
    public FibonacciPriceExpansionDataCacheTool()
    {
        // Labels default to a fixed left position, and the level direction defaults to not
        // reversed.
        BilletPosition = DrawingBilletPosition.FixedLeft;
        IsReversed = false;

        // Expansion is measured between two anchor points.
        InitPoints(2);
    }

    /// <summary>
    /// Calculates price by the fibonacci levels.
    /// </summary>
    /// <param name="level">Level value.</param>
    /// <param name="roundPrice">If true, the resulting price will be rounded to the tool. </param>
    public override double CalculatePriceByLevel(double level, bool roundPrice = false)
    {
        // H4 is the start anchor's price and H5 the end anchor's; IsReversed swaps them.
        double H4 = !IsReversed ? Points[0][1] : Points[1][1];
        double H5 = !IsReversed ? Points[1][1] : Points[0][1];
        double H1 = H4 - H5;

        // The level is a percentage of the move, projected past H5 in the move's direction. With
        // H4=100, H5=110 and level 61.8: H1=-10, so the result is 110+6.18=116.18. The roundPrice
        // argument is not used here.
        return H5 - H1 * level / 100;
    }
}
