namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    /// <summary>The server's time now (UTC): the local clock corrected by the platform's server time offset.</summary>
    public DateTime ServerTime => Core.Instance.TimeUtils.DateTimeUtcNow;
}
