namespace TradingPlatform.BusinessLayer.Utils.Extensions;

public static class TimeSpanExtensions
{
    /// <summary>A span as a countdown: "hh:mm:ss", with the days before it ("2d 03:04:05"); a negative span reads as zero.</summary>
    public static string ToReadable(this TimeSpan span)
    {
        if (span < TimeSpan.Zero)
            span = TimeSpan.Zero;
        var clock = $"{span.Hours:00}:{span.Minutes:00}:{span.Seconds:00}";
        return span.Days > 0 ? $"{span.Days}d {clock}" : clock;
    }
}
