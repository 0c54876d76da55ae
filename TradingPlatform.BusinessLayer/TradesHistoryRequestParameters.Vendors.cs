namespace TradingPlatform.BusinessLayer;

public partial class TradesHistoryRequestParameters
{
    /// <summary>The symbols whose trades are asked for (null: every symbol).</summary>
    public string[] SymbolIds { get; set; }

    /// <summary>Where the vendor reports how far the loading got (percent).</summary>
    public IProgress<float> Progress { get; set; }
}
