namespace TradingPlatform.BusinessLayer;

public enum TimeZoneType
{
    Local,
    Exchange,
    Utc,
}
