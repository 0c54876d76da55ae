using System;

namespace WooXVendor
{
    /// <summary>The exchange's timestamps (Unix milliseconds) as UTC times (the models' Time/StartTime); none gives default.</summary>
    internal static class TimeConverter
    {
        internal static DateTime FromTimestamp(long? timestamp)
            => timestamp.HasValue ? DateTimeOffset.FromUnixTimeMilliseconds(timestamp.Value).UtcDateTime : default;
    }
}
