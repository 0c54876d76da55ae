namespace TradingPlatform.BusinessLayer;

/// <summary>A period of user trades to load.</summary>
public partial class TradesHistoryRequestParameters
{
    public DateTime From { get; set; }
    public DateTime To { get; set; }
    public CancellationToken CancellationToken { get; set; }
}
