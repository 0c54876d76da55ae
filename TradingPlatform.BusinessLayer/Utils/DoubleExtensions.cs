namespace TradingPlatform.BusinessLayer.Utils;

public static class DoubleExtensions
{
    /// <summary>True for NaN and for zero (a value that was not set).</summary>
    public static bool IsNanOrDefault(this double value) => double.IsNaN(value) || value == default;
}
