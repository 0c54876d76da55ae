namespace TradingPlatform.BusinessLayer;

public partial class ConnectionResult
{
    /// <summary>Whether the connect attempt was cancelled.</summary>
    public bool Cancelled => this.State == ConnectionState.Cancelled;
}
