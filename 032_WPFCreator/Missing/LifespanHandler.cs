// Missing from the repository: NativeHTMLControl's lifespan handler, written from its callers. A page's popup opens
// only while AllowOpenNewWindow is set (otherwise it is refused); the page closing its window is raised as OnClose.
using CefSharp;

namespace WPFChromiumCreator;

internal sealed class LifespanHandler : ILifeSpanHandler
{
    public bool AllowOpenNewWindow { get; set; }

    public event Action OnClose;

    public bool OnBeforePopup(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, string targetFrameName, WindowOpenDisposition targetDisposition, bool userGesture, out IWebBrowser newBrowser)
    {
        newBrowser = null;
        return !AllowOpenNewWindow;
    }

    public void OnAfterCreated(IWebBrowser chromiumWebBrowser, IBrowser browser) { }

    public bool DoClose(IWebBrowser chromiumWebBrowser, IBrowser browser)
    {
        OnClose?.Invoke();
        return false;
    }

    public void OnBeforeClose(IWebBrowser chromiumWebBrowser, IBrowser browser) { }
}
