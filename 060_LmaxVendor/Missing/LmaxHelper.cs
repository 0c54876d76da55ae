namespace Com.Lmax.Api
{
    /// <summary>Number and time conversions of the history files, as the part's toolkit does them.</summary>
    internal static class LmaxHelper
    {
        /// <summary>Invariant number text; empty or unparsable text gives 0.</summary>
        internal static double FormatDouble(string text) => LMAXVendor.LMAXToolKit.ConvertStrToDouble(text);

        /// <summary>Milliseconds since 1970-01-01 UTC to .NET ticks.</summary>
        internal static long ConvertTimestampToTicks(long timestamp) => LMAXVendor.LMAXToolKit.LMAXTicksToMicrosoftTicks(timestamp);
    }
}
