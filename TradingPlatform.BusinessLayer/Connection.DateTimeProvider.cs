namespace TradingPlatform.BusinessLayer;

public partial class Connection : ICurrentDateTimeProvider
{
    /// <summary>The connection's server time (UTC).</summary>
    public DateTime DateTimeUtcNow => this.ServerTime;
}
