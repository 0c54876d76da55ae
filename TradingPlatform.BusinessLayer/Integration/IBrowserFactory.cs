namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>Opens a browser window of the platform (the host's window manager): vendors use it for sign-in pages.</summary>
public interface IBrowserFactory
{
    IBrowser CreateBrowser(string url = null);
}
