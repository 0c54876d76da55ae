using System;

namespace WooXVendor
{
    /// <summary>The exchange's timestamps (Unix milliseconds) as UTC times (the models' Time/StartTime); none gives default.</summary>
    internal static class TimeConverter
    {
        internal static DateTime FromTimestamp(long? timestamp)
            => timestamp.HasValue ? DateTimeOffset.FromUnixTimeMilliseconds(timestamp.Value).UtcDateTime : default;

        /// <summary>A fractional timestamp (the position replies): Unix seconds with their fraction.</summary>
        internal static DateTime? FromTimestamp(double? timestamp)
            => timestamp.HasValue ? DateTimeOffset.UnixEpoch.UtcDateTime.AddSeconds(timestamp.Value) : null;
    }
}
