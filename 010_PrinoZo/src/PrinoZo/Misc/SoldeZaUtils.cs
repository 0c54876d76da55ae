/*
 * Small conversions for nullable numbers and for price text.
 */
using Force.Crc32;
using System.Collections.Generic;
using System.Globalization;
using System.Net.Http;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace PrinoZo.Misc;

internal static class SoldeZaUtils
{
    public static double NaNToNull(this double? value)
    {
        // A missing value becomes double.NaN.
        return value.GetValueOrDefault(double.NaN);
    }

    public static string ToStr(this double value)
    {
        // Infinity and NaN are formatted as 0, so no non-numeric text reaches the request.
        if (double.IsInfinity(value) || double.IsNaN(value))
        {
            value = 0;
        }
        return value.ToString(SoldeZaConstant.PriceValidFormat, CultureInfo.InvariantCulture);
    }
}

internal static class NullableLongExtensions
{
    public static long NullToZero(this long? value)
    {
        // A missing value becomes 0.
        return value.GetValueOrDefault();
    }
}
