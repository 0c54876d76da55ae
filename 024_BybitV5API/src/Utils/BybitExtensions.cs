using System;
using System.ComponentModel;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using BybitV5API.API;
using BybitV5API.API.Models;

namespace BybitV5API.Utils;

/// <summary>
/// Conversion, enum-text, exception and header helpers shared by the API client.
/// </summary>
internal static class BybitExtensions
{
    internal static DateTime FromMillisecondsToUtcDateTime(this long? unixMillisec)
    {
        // A null timestamp maps to default(DateTime), not to the Unix epoch, so callers cannot
        // tell a missing value from the year-one minimum.
        return unixMillisec == null ? default : unixMillisec.Value.FromMillisecondsToUtcDateTime();
    }

    internal static DateTime FromMillisecondsToUtcDateTime(this long unixMillisec)
    {
        // For example 1700000000000 ms gives 2023-11-14 22:13:20 UTC; values outside the range
        // DateTimeOffset supports throw ArgumentOutOfRangeException.
        return DateTimeOffset.FromUnixTimeMilliseconds(unixMillisec).UtcDateTime;
    }

    /// <summary>
    /// DateTimeOffset takes the offset from dt.Kind, so Local and Unspecified values are treated as
    /// local time and shifted before conversion; only Utc values convert unchanged.
    /// </summary>
    internal static long FromUtcDateTimeToUnixMilliseconds(this DateTime dt) => new DateTimeOffset(dt).ToUnixTimeMilliseconds();

    /// <summary>
    /// Walks the inner-exception chain, joining each message with " Inner exception: ", so the
    /// depth of recursion equals the chain length.
    /// </summary>
    internal static string GetFullMessageRecursive(this Exception exception)
    {
        var result = new StringBuilder(exception.Message);

        if (exception.InnerException is not null)
            result.Append($" Inner exception: {exception.InnerException.GetFullMessageRecursive()}");

        return result.ToString();
    }
    internal static string GetEnumMember(this Enum value) => value.GetAttributeValueOrDefault<string, EnumMemberAttribute>(a => a.Value, value.ToString());
    
    internal static string GetDescription(this Enum value) => value.GetAttributeValueOrDefault<string, DescriptionAttribute>(a => a.Description, value.ToString());

    /// <summary>
    /// Gets the attribute value for the member, or the default value provided if the attribute was not found
    /// </summary>
    internal static TValue GetAttributeValueOrDefault<TValue, TAttribute>(
        this Enum value,
        Func<TAttribute, TValue> valueFunc,
        TValue defaultValue)
    {
        // Looks up the field named by ToString(); a combined flags value or an undefined number
        // names no field, so GetField returns null and the chained call throws.
        var att = value.GetType().GetField(value.ToString())
            .GetCustomAttributes(typeof(TAttribute), false)
            .Cast<TAttribute>()
            .FirstOrDefault();

        // A missing attribute or a null selector both fall back to defaultValue.
        return valueFunc == null || att == null ? defaultValue : valueFunc(att);
    }
    /// <summary>
    /// Extracts Bybit-specific response headers from the HTTP response, including rate limiting and time synchronization
    /// information.
    /// </summary>
    /// <param name="response">The HTTP response message from which to extract Bybit headers. Cannot be null.</param>
    /// <returns>A BybitResponseHeaders object containing values from the X-Bapi-Limit, X-Bapi-Limit-Status,
    /// X-Bapi-Limit-Reset-Timestamp, and Timenow headers if present and valid; otherwise, properties are null.</returns>
    internal static BybitResponseHeaders GetHeaders(this HttpResponseMessage response) 
    {
        // Each property stays null unless its header is present and its first value parses; later
        // values of a repeated header are ignored.
        var headers = new BybitResponseHeaders();

        if (response.Headers.TryGetValues("X-Bapi-Limit", out var limitValues) &&
            int.TryParse(limitValues.FirstOrDefault(), out var limit))
        {
            headers.RateLimit = limit;
        }

        if (response.Headers.TryGetValues("X-Bapi-Limit-Status", out var statusValues) &&
            int.TryParse(statusValues.FirstOrDefault(), out var status))
        {
            headers.RateLimitStatus = status;
        }

        if (response.Headers.TryGetValues("X-Bapi-Limit-Reset-Timestamp", out var resetValues) &&
            long.TryParse(resetValues.FirstOrDefault(), out var resetTimestamp))
        {
            headers.RateLimitResetTimestamp = resetTimestamp;
        }

        if (response.Headers.TryGetValues("Timenow", out var timeValues) &&
            long.TryParse(timeValues.FirstOrDefault(), out var time))
        {
            headers.TimeNow = time;
        }

        return headers;
    }

}
