namespace TradingPlatform.BusinessLayer.Utils;

public static partial class CoreMath
{
    /// <summary>The number of decimals of a value (e.g. 0.25 gives 2), trailing zeros left out.</summary>
    public static int GetValuePrecision(this decimal value)
    {
        value = Math.Abs(value);
        int precision = 0;
        while (value != Math.Truncate(value) && precision < 28)
        {
            value *= 10;
            precision++;
        }
        return precision;
    }
}
