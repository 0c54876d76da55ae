namespace TradingPlatform.BusinessLayer.Utils.Extensions;

public static class EnumerableFormatExtensions
{
    /// <summary>The items joined by commas (an empty text for null), for logs and keys.</summary>
    public static string ToFullString<T>(this IEnumerable<T> items) => items == null ? string.Empty : string.Join(",", items);
}
