// Stand-in for CefSharp.Wpf's ChromiumWebBrowser: a plain WPF control with no browser engine. It keeps what a
// browser keeps without one: the address, the back/forward history, the handlers and the bound-object repository;
// a navigation asks the request handler first and, when not cancelled, ends with FrameLoadEnd for the main frame.
// Scripts don't run (CanExecuteJavascriptInMainFrame stays false; EvaluateScriptAsync answers that it can't).
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

namespace CefSharp.Wpf
{
    public class ChromiumWebBrowser : Control, IWebBrowser
    {
        private sealed class Frame : IFrame
        {
            public bool IsMain { get; init; }
            public string Url { get; init; }
            public string Name { get; init; }
        }

        private sealed class Browser : IBrowser
        {
            private static int lastId;
            public int Identifier { get; } = Interlocked.Increment(ref lastId);
            public IFrame MainFrame { get; set; }
        }

        private sealed class Request : IRequest
        {
            public string Url { get; init; }
            public TransitionType TransitionType { get; init; }
        }

        private readonly Browser browser = new();
        private readonly List<string> history = new();
        private int historyIndex = -1;
        private readonly JavascriptObjectRepository objectRepository = new();

        public ChromiumWebBrowser()
        {
            Loaded += (_, _) => SetInitialized();
        }

        public string Address { get; set; }
        /// <summary>The markup last loaded with LoadHtml, by address.</summary>
        public string Html { get; private set; }
        public bool IsBrowserInitialized { get; private set; }
        public bool IsDisposed { get; private set; }
        public bool IsLoading { get; private set; }
        public bool CanExecuteJavascriptInMainFrame => false;
        public bool CanGoBack => historyIndex > 0;
        public bool CanGoForward => historyIndex >= 0 && historyIndex < history.Count - 1;

        public IRequestHandler RequestHandler { get; set; }
        public ILifeSpanHandler LifeSpanHandler { get; set; }
        public IContextMenuHandler MenuHandler { get; set; }
        public IResourceRequestHandlerFactory ResourceRequestHandlerFactory { get; set; }
        public IJavascriptObjectRepository JavascriptObjectRepository => objectRepository;

        public ICommand CutCommand => ApplicationCommands.Cut;
        public ICommand CopyCommand => ApplicationCommands.Copy;
        public ICommand PasteCommand => ApplicationCommands.Paste;
        public ICommand SelectAllCommand => ApplicationCommands.SelectAll;

        public event DependencyPropertyChangedEventHandler IsBrowserInitializedChanged;
        public event EventHandler<FrameLoadEndEventArgs> FrameLoadEnd;

        public IBrowser GetBrowser() => browser;

        private void SetInitialized()
        {
            if (IsBrowserInitialized || IsDisposed)
                return;
            IsBrowserInitialized = true;
            IsBrowserInitializedChanged?.Invoke(this, new DependencyPropertyChangedEventArgs(UIElement.IsEnabledProperty, false, true));
        }

        public void Load(string url) => Navigate(url, null, TransitionType.Explicit, true);

        internal void LoadHtmlInternal(string html, string url) => Navigate(url, html, TransitionType.Explicit, true);

        private bool Navigate(string url, string html, TransitionType transition, bool addToHistory)
        {
            if (IsDisposed)
                return false;
            var frame = new Frame { IsMain = true, Url = url, Name = string.Empty };
            if (RequestHandler != null && RequestHandler.OnBeforeBrowse(this, browser, frame, new Request { Url = url, TransitionType = transition }, false, false))
                return false;

            Address = url;
            if (html != null)
                Html = html;
            if (addToHistory)
            {
                if (historyIndex < history.Count - 1)
                    history.RemoveRange(historyIndex + 1, history.Count - historyIndex - 1);
                history.Add(url);
                historyIndex = history.Count - 1;
            }
            browser.MainFrame = frame;
            IsLoading = true;
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                IsLoading = false;
                if (!IsDisposed)
                    FrameLoadEnd?.Invoke(this, new FrameLoadEndEventArgs(browser, frame, 200));
            }));
            return true;
        }

        internal void GoBackInternal()
        {
            if (!CanGoBack)
                return;
            if (Navigate(history[historyIndex - 1], null, TransitionType.ForwardBack, false))
                historyIndex--;
        }

        internal void GoForwardInternal()
        {
            if (!CanGoForward)
                return;
            if (Navigate(history[historyIndex + 1], null, TransitionType.ForwardBack, false))
                historyIndex++;
        }

        internal void ReloadInternal()
        {
            if (Address != null)
                Navigate(Address, null, TransitionType.Reload, false);
        }

        protected virtual void OnBrowserWasHidden(bool hidden) { }

        protected virtual void Dispose(bool disposing)
        {
            if (IsDisposed)
                return;
            IsDisposed = true;
            LifeSpanHandler?.OnBeforeClose(this, browser);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}

namespace CefSharp
{
    using CefSharp.Wpf;

    /// <summary>Stand-in for CefSharp's WebBrowserExtensions: the calls 032 makes on a browser.</summary>
    public static class WebBrowserExtensions
    {
        public static void LoadHtml(this IWebBrowser browser, string html, string url)
            => ((ChromiumWebBrowser)browser).LoadHtmlInternal(html, url);

        /// <summary>No script engine here: the script is dropped.</summary>
        public static void ExecuteScriptAsync(this IWebBrowser browser, string script)
        {
            if (browser.IsDisposed)
                throw new ObjectDisposedException(nameof(browser));
        }

        public static Task<JavascriptResponse> EvaluateScriptAsync(this IWebBrowser browser, string script, TimeSpan? timeout = null)
            => Task.FromResult(new JavascriptResponse { Success = false, Message = "No JavaScript engine: CefSharp is not available in this build" });

        public static void Back(this IWebBrowser browser) => ((ChromiumWebBrowser)browser).GoBackInternal();
        public static void Forward(this IWebBrowser browser) => ((ChromiumWebBrowser)browser).GoForwardInternal();
        public static void Reload(this IWebBrowser browser, bool ignoreCache = false) => ((ChromiumWebBrowser)browser).ReloadInternal();

        /// <summary>No engine, so nothing to print.</summary>
        public static void Print(this IWebBrowser browser) { }

        /// <summary>No engine, so no developer tools.</summary>
        public static void ShowDevTools(this IWebBrowser browser) { }
    }
}
