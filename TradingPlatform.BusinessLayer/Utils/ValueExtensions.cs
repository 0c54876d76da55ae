namespace TradingPlatform.BusinessLayer
{
    public static class ValueExtensions
    {
        /// <summary>Whether the value equals one of the given ones (the chart's selector checks).</summary>
        public static bool IsOneOf<T>(this T value, params T[] values) => values != null && values.Contains(value);
    }
}
