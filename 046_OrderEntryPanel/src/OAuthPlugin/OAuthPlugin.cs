/*
 * Hosts an embedded browser window used for OAuth sign-in and exposes it through
 * IOAuthBrowserControl. ShowBrowser packs the URL and the new-window flag into plugin parameters
 * and goes through Populate, which loads any well-formed absolute URL on a background task. When a
 * page finishes loading, the window thread re-lays out and focuses the browser and raises
 * Navigated with the loaded URL. BrowserClosed fires when either the window or the browser signals
 * that it closed, and CloseBrowser clears cookies for the last loaded URL before closing the
 * window. Hotkeys are always blocked while this plugin is active.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Licence;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace OAuthPlugin
{
    public class OAuthPlugin : Plugin, IOAuthBrowserControl, IHotkeyBlocker
    {
        /// <summary>
        /// Created in Initialize and set to null in Dispose; later handlers check for null because
        /// they can run after disposal.
        /// </summary>
        private IHTMLNativeControl contentBrowser;
        /// <summary>
        /// Remembered so CloseBrowser can delete the cookies of the page that was opened last.
        /// </summary>
        private string lastOpenUrl;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "OAuthPlugin",
                Title = "OAuth",
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.OnDemand,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.InCenterOfMonitor,
                    AllowsTransparency = false,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true
                }
            };
        }

        public override Size DefaultSize
        {
            get { return new Size(576, 696); }
        }

        public override void Initialize()
        {
            base.Initialize();

            Window.ClosedNative += Window_ClosedNative;

            // Both the native window close and the browser's own life-span close lead to the same
            // handler, so BrowserClosed fires for either path.
            contentBrowser = Window.CreateHTMLControl("contentBrowser");
            contentBrowser.BrowserLoaded += ContentBrowser_BrowserLoaded;
            contentBrowser.CloseByLifeSpan += Window_ClosedNative;
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // Keeps the browser inside the non-client margin whenever the window layout changes.
            if (contentBrowser is not null)
                contentBrowser.Layout.Margin = NonClientMargin;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // With null args both parameter reads are skipped, and a value of the wrong type is
            // ignored.
            if (args?.GetParam("allowOpenNewWindow") is bool param)
                contentBrowser.AllowOpenNewWindow = param;

            if (args?.GetParam("PARAMETER") is string urlFromParams)
            {
                // A URL that is empty or not absolute leaves both the browser page and lastOpenUrl
                // as they were.
                if (!string.IsNullOrEmpty(urlFromParams) && Uri.IsWellFormedUriString(urlFromParams, UriKind.Absolute))
                {
                    lastOpenUrl = urlFromParams;
                    // Loading runs off the calling thread; any exception is logged inside the task
                    // rather than thrown to the caller.
                    Task.Run(() =>
                    {
                        try
                        {
                            contentBrowser.LoadHTML(urlFromParams);
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }
                    });
                }
            }
        }

        public override void Dispose()
        {
            // Handlers are detached before disposal so no load or close event reaches a disposed
            // control, and the null stops the layout and load handlers from using it.
            if (contentBrowser is not null)
            {
                contentBrowser.BrowserLoaded -= ContentBrowser_BrowserLoaded;
                contentBrowser.CloseByLifeSpan -= Window_ClosedNative;
                contentBrowser.Dispose();
                contentBrowser = null;
            }

            base.Dispose();
        }

        private void ContentBrowser_BrowserLoaded(NativeWebBrowserEventArgs obj)
        {
            Window.InvokeAsync(() =>
            {
                if (contentBrowser is not null)
                {
                    // The width is set to 2 and then back to NaN, so it ends at NaN but goes
                    // through a layout change before the control takes focus.
                    contentBrowser.Layout.Width = 2d;
                    contentBrowser.Layout.Width = double.NaN;
                    contentBrowser.Focus();
                }

                // Raised on the window thread even after Dispose, with the URL carried by the load
                // event.
                Navigated?.Invoke(obj.Url);

                return true;
            });
        }

        #region IOAuthBrowserControl

        public event Action BrowserClosed;

        public event Action<string> Navigated;

        /// <summary>
        /// Shared by Window.ClosedNative and contentBrowser.CloseByLifeSpan.
        /// </summary>
        private void Window_ClosedNative()
        {
            BrowserClosed?.Invoke();
        }

        public void CloseBrowser()
        {
            try
            {
                // A cookie failure is logged and does not stop the window from closing below.
                contentBrowser?.DeleteCookies(lastOpenUrl, String.Empty);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            Window?.Close();
        }

        public void ShowBrowser(string url, bool allowOpenNewWindow)
        {
            // Both values are read back by Populate under these same keys.
            Populate(new PluginParameters().Add("PARAMETER", url)
                                           .Add("allowOpenNewWindow", allowOpenNewWindow));
        }

        #endregion

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // The layout and duplicate entries are hidden from this window's context menu before
            // it is shown.
            if (LayoutItem is not null)
                LayoutItem.Visible = false;

            if (DuplicatePanelItem is not null)
                DuplicatePanelItem.Visible = false;

            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Always true, so hotkeys are blocked for this plugin at all times.
        /// </summary>
        public bool IsHotkeysBlocked => true;
    }
}
