namespace TradingPlatform.BusinessLayer.Utils;

public static partial class CoreMath
{
    /// <summary>The value, or the default where it is NaN.</summary>
    public static double ProcessNaN(double value, double defaultValue) => double.IsNaN(value) ? defaultValue : value;
}
