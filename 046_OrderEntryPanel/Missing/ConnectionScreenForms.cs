using System;
using System.Collections.Generic;
using System.Linq;

namespace ConnectionScreenPlugin
{
    /// <summary>Helpers the connections screen calls that nothing holds.</summary>
    internal static class ConnectionScreenForms
    {
        public static bool IsAny<T>(this IEnumerable<T> items, Func<T, bool> predicate) => items != null && items.Any(predicate);

        /// <summary>An uptime as "2 d 03:04:05" (days only when there are any).</summary>
        public static string ToReadableLong(this TimeSpan time)
            => time.Days > 0 ? $"{time.Days} d {time:hh\\:mm\\:ss}" : time.ToString("hh\\:mm\\:ss");
    }
}
