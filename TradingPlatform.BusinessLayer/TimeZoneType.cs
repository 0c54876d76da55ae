namespace TradingPlatform.BusinessLayer;

public enum TimeZoneType
{
    Local,
    Exchange,
    Utc,
    /// <summary>A fixed zone given by its TimeZoneInfo (the zone's own offset rules).</summary>
    Ofset,
    /// <summary>An exchange's (venue's) own zone, given by its TimeZoneInfo.</summary>
    Venue,
    /// <summary>A zone the user picked from the system zones, given by its TimeZoneInfo.</summary>
    Custom,
    UtcOffset = Ofset, // the chart model's name
    SourceTimeZone = Custom, // 046's chart exporter: a system zone given by its TimeZoneInfo
}
