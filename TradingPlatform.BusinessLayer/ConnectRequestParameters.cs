namespace TradingPlatform.BusinessLayer;

/// <summary>What a vendor connects with: the connection's settings.</summary>
public partial class ConnectRequestParameters
{
    public IList<SettingItem> ConnectionSettings { get; set; }
    public CancellationToken CancellationToken { get; set; }
}
