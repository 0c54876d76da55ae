namespace TradingPlatform.BusinessLayer.Utils;

public static partial class CoreMath
{
    /// <summary>The value rounded down to a multiple of the increment.</summary>
    public static double FloorToIncrement(this double value, double increment)
    {
        if (increment <= 0 || double.IsNaN(value) || double.IsNaN(increment))
            return value;
        // a tiny tolerance keeps e.g. 0.3 / 0.1 = 2.9999999999999996 at 3
        double floored = Math.Floor(value / increment + 1e-9) * increment;
        return Math.Round(floored, Decimals(increment));
    }
}
