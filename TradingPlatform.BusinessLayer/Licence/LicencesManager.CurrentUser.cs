namespace TradingPlatform.BusinessLayer.Licence;

public partial class LicencesManager
{
    /// <summary>The user signed in to the licence server; the server is not here and refuses every sign-in, so there is none (null).</summary>
    public LicenceUser CurrentUser { get; private set; }
}
