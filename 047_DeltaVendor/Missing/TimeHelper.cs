namespace DeltaVendor.Common;

/// <summary>The exchange's feed timestamps are microseconds since the Unix epoch (UTC).</summary>
internal static class TimeHelper
{
    internal static DateTime FromTimestamp(long microseconds) => DateTimeOffset.FromUnixTimeMilliseconds(microseconds / 1000L).UtcDateTime;
}
