namespace TradingPlatform.BusinessLayer;

public partial class ConnectRequestParameters
{
    /// <summary>Where the vendor reports the steps of its connect (a text per step).</summary>
    public IProgress<string> ConnectingProgress { get; set; } = new Progress<string>();
}
