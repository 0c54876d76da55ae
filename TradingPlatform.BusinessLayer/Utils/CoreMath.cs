namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>The core's arithmetic of prices and quantities.</summary>
public static partial class CoreMath
{
    /// <summary>The value rounded to the nearest multiple of the increment (halves away from zero).</summary>
    public static double RoundToIncrement(this double value, double increment)
    {
        if (increment <= 0 || double.IsNaN(value) || double.IsNaN(increment))
            return value;
        double rounded = Math.Round(value / increment, MidpointRounding.AwayFromZero) * increment;
        return Math.Round(rounded, Decimals(increment));
    }

    /// <summary>The quantity-weighted average of prices, rounded to the symbol's tick size where one is given.</summary>
    public static double GetWeightedAverage(IEnumerable<(double Price, double Quantity)> items, Symbol symbol = null)
    {
        double sum = 0, quantity = 0;
        foreach (var (price, qty) in items)
        {
            sum += price * qty;
            quantity += qty;
        }

        if (quantity == 0)
            return double.NaN;
        double average = sum / quantity;
        return symbol != null ? symbol.RoundPriceToTickSize(average) : average;
    }

    private static int Decimals(double step)
    {
        int decimals = 0;
        while (Math.Abs(step - Math.Round(step)) > 1e-9 && decimals < 12)
        {
            step *= 10;
            decimals++;
        }
        return decimals;
    }
}
