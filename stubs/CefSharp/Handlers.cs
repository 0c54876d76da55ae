// Stand-in for CefSharp's browser, frame and handler interfaces and the values they carry: only the members 032
// (WPFChromiumCreator) implements or reads.
namespace CefSharp;

public interface IWebBrowser : IDisposable
{
    string Address { get; }
    bool IsBrowserInitialized { get; }
    bool IsDisposed { get; }
    bool CanExecuteJavascriptInMainFrame { get; }
    IRequestHandler RequestHandler { get; set; }
    ILifeSpanHandler LifeSpanHandler { get; set; }
    IContextMenuHandler MenuHandler { get; set; }
    IResourceRequestHandlerFactory ResourceRequestHandlerFactory { get; set; }
    IJavascriptObjectRepository JavascriptObjectRepository { get; }
    void Load(string url);
    IBrowser GetBrowser();
}

public interface IBrowser
{
    int Identifier { get; }
    IFrame MainFrame { get; }
}

public interface IFrame
{
    bool IsMain { get; }
    string Url { get; }
    string Name { get; }
}

public interface IRequest
{
    string Url { get; }
    TransitionType TransitionType { get; }
}

[Flags]
public enum TransitionType : uint
{
    LinkClicked = 0,
    Explicit = 1,
    AutoSubFrame = 3,
    FormSubmit = 7,
    Reload = 8,
    ForwardBack = 0x01000000,
}

public enum WindowOpenDisposition { Unknown, CurrentTab, SingletonTab, NewForegroundTab, NewBackgroundTab, NewPopup, NewWindow }

public enum CefTerminationStatus { AbnormalTermination, ProcessWasKilled, ProcessCrashed, OutOfMemory }

public interface IRequestHandler
{
    /// <summary>Asked before each navigation; true cancels it.</summary>
    bool OnBeforeBrowse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool userGesture, bool isRedirect);

    /// <summary>Asked before a link opens in another tab or window; true cancels it.</summary>
    bool OnOpenUrlFromTab(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, WindowOpenDisposition targetDisposition, bool userGesture);

    void OnRenderProcessTerminated(IWebBrowser chromiumWebBrowser, IBrowser browser, CefTerminationStatus status);
}

public interface ILifeSpanHandler
{
    /// <summary>Asked before a popup opens; true cancels it. newBrowser may be set to host it elsewhere.</summary>
    bool OnBeforePopup(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, string targetFrameName, WindowOpenDisposition targetDisposition, bool userGesture, out IWebBrowser newBrowser);

    void OnAfterCreated(IWebBrowser chromiumWebBrowser, IBrowser browser);

    /// <summary>Asked when the page closes its window; false lets the close go on.</summary>
    bool DoClose(IWebBrowser chromiumWebBrowser, IBrowser browser);

    void OnBeforeClose(IWebBrowser chromiumWebBrowser, IBrowser browser);
}

[Flags]
public enum ContextMenuType { None = 0, Page = 1, Frame = 2, Link = 4, Media = 8, Selection = 16, Editable = 32 }

[Flags]
public enum ContextMenuEditState { None = 0, CanUndo = 1, CanRedo = 2, CanCut = 4, CanCopy = 8, CanPaste = 16, CanDelete = 32, CanSelectAll = 64, CanTranslate = 128 }

public enum CefMenuCommand { NotFound = -1, Back = 100, Forward = 101, Reload = 102, Undo = 110, Redo = 111, Cut = 112, Copy = 113, Paste = 114, Delete = 115, SelectAll = 116 }

[Flags]
public enum CefEventFlags : uint { None = 0, ShiftDown = 2, ControlDown = 4, AltDown = 8, LeftMouseButton = 16 }

public interface IContextMenuParams
{
    ContextMenuType TypeFlags { get; }
    ContextMenuEditState EditStateFlags { get; }
}

public interface IMenuModel
{
    int Count { get; }
    bool Clear();
}

public interface IRunContextMenuCallback : IDisposable
{
    void Continue(CefMenuCommand commandId, CefEventFlags eventFlags);
    void Cancel();
}

public interface IContextMenuHandler
{
    void OnBeforeContextMenu(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model);
    bool OnContextMenuCommand(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, CefMenuCommand commandId, CefEventFlags eventFlags);
    void OnContextMenuDismissed(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame);
    bool RunContextMenu(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model, IRunContextMenuCallback callback);
}

public class FrameLoadEndEventArgs : EventArgs
{
    public FrameLoadEndEventArgs(IBrowser browser, IFrame frame, int httpStatusCode)
    {
        Browser = browser;
        Frame = frame;
        Url = frame?.Url;
        HttpStatusCode = httpStatusCode;
    }

    public IBrowser Browser { get; }
    public IFrame Frame { get; }
    public string Url { get; }
    public int HttpStatusCode { get; }
}

public class JavascriptResponse
{
    public bool Success { get; set; }
    public string Message { get; set; }
    public object Result { get; set; }
}
