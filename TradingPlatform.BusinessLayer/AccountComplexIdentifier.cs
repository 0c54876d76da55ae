namespace TradingPlatform.BusinessLayer;

/// <summary>An account named by its id (and the connection it belongs to).</summary>
public partial class AccountComplexIdentifier
{
    public string AccountId { get; set; }
    public string ConnectionId { get; set; }
}
