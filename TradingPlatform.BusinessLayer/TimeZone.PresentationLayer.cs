namespace TradingPlatform.BusinessLayer;

public partial class TimeZone
{
    /// <summary>The places of a zone as its system name lists them (the text after the offset), e.g. "Amsterdam, Berlin".</summary>
    public static string Cities(TimeZone timeZone)
    {
        var name = timeZone?.TimeZoneInfo?.DisplayName;
        if (string.IsNullOrEmpty(name))
            return string.Empty;
        int end = name.IndexOf(") ", StringComparison.Ordinal);
        return end >= 0 ? name[(end + 2)..] : name;
    }
}
