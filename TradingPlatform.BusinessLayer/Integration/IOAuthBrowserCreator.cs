namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>Creates the sign-in browser of an OAuth connection (the host application).</summary>
public interface IOAuthBrowserCreator
{
    IOAuthBrowserControl CreateBrowser(bool showBrowserWindow);
}
