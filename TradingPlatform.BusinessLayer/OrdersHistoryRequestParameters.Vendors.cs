namespace TradingPlatform.BusinessLayer;

public partial class OrdersHistoryRequestParameters
{
    /// <summary>Where the vendor reports how far the loading got (percent).</summary>
    public IProgress<float> Progress { get; set; }
}
