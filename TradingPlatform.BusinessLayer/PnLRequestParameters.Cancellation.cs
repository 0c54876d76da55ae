namespace TradingPlatform.BusinessLayer;

public partial class PnLRequestParameters
{
    /// <summary>Cancels a calculation that waits on its vendor.</summary>
    public CancellationToken CancellationToken { get; set; }
}
