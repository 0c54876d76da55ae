namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The sign-in browser of an OAuth connection (046's OAuth panel implements it).</summary>
public interface IOAuthBrowserControl
{
    event Action BrowserClosed;

    event Action<string> Navigated;

    void ShowBrowser(string url, bool allowOpenNewWindow);

    void CloseBrowser();
}
