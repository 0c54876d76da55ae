namespace TradingPlatform.BusinessLayer;

public partial class SubscribeQuotesParameters
{
    public CancellationToken CancellationToken { get; set; }
}
