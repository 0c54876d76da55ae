namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    /// <summary>The connection's limits on trading requests, where it has any (senders wait on them; null: none).</summary>
    public RequestsLimitation Limitation { get; set; }
}
