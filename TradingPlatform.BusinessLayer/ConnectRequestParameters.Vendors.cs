namespace TradingPlatform.BusinessLayer;

public partial class ConnectRequestParameters
{
    public ConnectRequestParameters()
    { }

    public ConnectRequestParameters(IList<SettingItem> connectionSettings)
    {
        this.ConnectionSettings = connectionSettings;
    }
}
