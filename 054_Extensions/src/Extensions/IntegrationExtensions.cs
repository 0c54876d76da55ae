/*
 * Null-friendly conversions: missing nullable numbers become double.NaN, and a missing long
 * timestamp becomes the current UTC time taken from the platform's Core time utilities.
 */
namespace Extensions;

using System;

using TradingPlatform.BusinessLayer;

internal static class NullableDoubleExtensions
{
    public static double ToDoubleOrNaN(this double? i) // double nullable to double NAN
        => i ?? double.NaN;
}

internal static class NullableFloatExtensions
{
    public static double ToDoubleOrNaN(this float? i) // nullable float to double NAN
        => i ?? double.NaN;
}

internal static class NullableIntExtensions
{
    public static double ToDoubleOrNaN(this int? i)
        => i ?? double.NaN;
}

internal static class NullableLongExtensions
{
    /// <summary>
    /// A present value goes through AsUnixMillisecondsToDateTime, while null falls back to
    /// Core.Instance.TimeUtils.DateTimeUtcNow.
    /// </summary>
    public static DateTime ToDateTimeOrNow(this long? i) => i?.AsUnixMillisecondsToDateTime() ?? Core.Instance.TimeUtils.DateTimeUtcNow;
    public static double ToDoubleOrNaN(this long? i) => i ?? double.NaN;
}
