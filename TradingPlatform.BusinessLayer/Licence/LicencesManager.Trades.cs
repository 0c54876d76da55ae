namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicencesManager
{
    /// <summary>The signed-in user's token for the vendor's web services: the licence server is not here and signs no one in, so there is none.</summary>
    public string AccessToken => null;
}
