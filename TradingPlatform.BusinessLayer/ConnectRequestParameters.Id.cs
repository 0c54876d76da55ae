namespace TradingPlatform.BusinessLayer;

public partial class ConnectRequestParameters
{
    /// <summary>The id of the connection being connected.</summary>
    public string ConnectionId { get; set; }
}
