namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// Unique ids (within the process) for generated quote items, e.g. the price levels of a synthesized order book.
/// GetNext and NewId are the two names callers use for the same counter.
/// </summary>
public static class IdGenerator
{
    private static long last;

    public static string GetNext() => Interlocked.Increment(ref last).ToString(System.Globalization.CultureInfo.InvariantCulture);

    public static string NewId() => GetNext();
}
