namespace TradingPlatform.BusinessLayer;

public enum TimeZoneType
{
    Local,
    Exchange,
    Utc,
    /// <summary>A fixed zone given by its TimeZoneInfo (the zone's own offset rules).</summary>
    Ofset,
}
