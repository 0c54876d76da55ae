namespace TradingPlatform.BusinessLayer;

public partial class TimeZone
{
    /// <summary>No zone set (046's DOM trader panel records its first zone while it has none).</summary>
    public bool IsEmpty => this.TimeZoneInfo == null;
}
