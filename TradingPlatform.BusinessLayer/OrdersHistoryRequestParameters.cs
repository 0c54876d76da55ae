namespace TradingPlatform.BusinessLayer;

/// <summary>A period of order history to load.</summary>
public partial class OrdersHistoryRequestParameters
{
    public DateTime From { get; set; }
    public DateTime To { get; set; }
    public CancellationToken CancellationToken { get; set; }
}
