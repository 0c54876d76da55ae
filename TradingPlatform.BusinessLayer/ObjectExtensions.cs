namespace TradingPlatform.BusinessLayer;

public static class ObjectExtensions
{
    /// <summary>The selector's result for a non-null object; null (default) for null.</summary>
    public static TResult IfNotNull<T, TResult>(this T obj, Func<T, TResult> selector) where T : class
        => obj == null ? default : selector(obj);
}
