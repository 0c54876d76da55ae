namespace DeltaVendor.API.Common;

/// <summary>The exchange's stream timestamps: microseconds since the Unix epoch (UTC).</summary>
internal static class TimeConverter
{
    internal static DateTime FromUnixTime(long microseconds) => global::DeltaVendor.Common.TimeHelper.FromTimestamp(microseconds);
}
