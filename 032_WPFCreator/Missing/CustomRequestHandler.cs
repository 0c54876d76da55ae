// Missing from the repository: NativeHTMLControl's request handler, written from its callers. With
// ProcessLinkByExternalBrowser a link the user follows opens in the system's browser instead of the panel; with
// SupressHistoryForwarding back/forward navigations are refused; a render-process end is raised as
// RenderProcessTerminate.
using CefSharp;

namespace WPFChromiumCreator;

internal sealed class CustomRequestHandler : IRequestHandler
{
    public bool ProcessLinkByExternalBrowser { get; set; }
    public bool SupressHistoryForwarding { get; set; }

    public event Action RenderProcessTerminate;

    public bool OnBeforeBrowse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool userGesture, bool isRedirect)
    {
        if (SupressHistoryForwarding && request.TransitionType.HasFlag(TransitionType.ForwardBack))
            return true;

        if (ProcessLinkByExternalBrowser && userGesture && frame.IsMain && request.Url.StartsWith("http"))
        {
            OpenExternal(request.Url);
            return true;
        }

        return false;
    }

    public bool OnOpenUrlFromTab(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, WindowOpenDisposition targetDisposition, bool userGesture)
    {
        if (ProcessLinkByExternalBrowser)
        {
            OpenExternal(targetUrl);
            return true;
        }
        return false;
    }

    public void OnRenderProcessTerminated(IWebBrowser chromiumWebBrowser, IBrowser browser, CefTerminationStatus status)
        => RenderProcessTerminate?.Invoke();

    private static void OpenExternal(string url)
        => System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(url) { UseShellExecute = true });
}
