/*
 * Reuses BrowserPanel as a bare browser window exposed through IBrowser. Empty overrides switch
 * off the address box, the buttons and their text, and the browser fills the non-client margin
 * with no top strip. Navigate loads an address at once when the control exists and otherwise
 * stores it, so that Initialize loads it after the base setup. Each finished load raises Navigated
 * with the loaded URL, and closing the window raises Closed.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace BrowserPanel
{
    public class TechnicalBrowserPanel : BrowserPanel, IBrowser
    {
        public event BrowserEventHandler Navigated;

        public event BrowserEventHandler Closed;

        /// <summary>
        /// Holds an address requested before contentBrowser existed; a later call before Initialize
        /// replaces it.
        /// </summary>
        private string needToLoadInContentBrowser;

        public string BrowserTitle
        {
            get
            {
                return this.CustomTitle;
            }
            set
            {
                this.CustomTitle = value;
            }
        }

        public Size BrowerSize
        {
            get
            {
                return this.Window.Size;
            }
            set
            {
                this.Window.Size = value;
            }
        }

        /// <summary>
        /// Hides the base descriptor, so this panel registers with its own template and a resizable
        /// screen window.
        /// </summary>
        public static new PluginInfo GetInfo()
        {
            var Info = new PluginInfo()
            {
                //Required settings
                Name = "TechnicalBrowserPanel",        //Internal plugin name
                Title = string.Empty,        //Plugin title
                FolderName = "BrowserPanel",
                TemplateName = "layoutTechnical.html",
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    PluginType = PluginType.Indicator,
                    AllowsTransparency = false,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true,
                    AllowMaximizeButton = true
                }
            };

            return Info;
        }

        public void Show()
        {
            this.Window.Show();
        }

        public void Close()
        {
            this.Window?.Close();
        }

        /// <summary>
        /// Replaces the base handler without the text-box write-back, because urlTextBoxController
        /// is never created here.
        /// </summary>
        protected override void ContentBrowser_BrowserLoaded(NativeWebBrowserEventArgs e)
        {
            try
            {
                this.Window?.InvokeAsync(() =>
                {
                    this.contentBrowser.Layout.Width = 2;
                    this.contentBrowser.Layout.Width = double.NaN;
                    return true;
                });
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            // Raised directly on the thread that delivered BrowserLoaded, outside the InvokeAsync
            // callback.
            this.OnNavigated(e.Url);
        }

        protected override void OnWindowClose()
        {
            // Subscribers hear Closed before the base window teardown runs.
            this.OnClosed();
            base.OnWindowClose();
        }

        /// <summary>
        /// Left empty, so urlTextBoxController stays null, and the base members that use it, the
        /// BrowserLoaded handler and PopulateUrlTextBox, must stay overridden as well.
        /// </summary>
        protected override void InitializeUrlTextBox()
        {
        }

        protected override void PopulateButtons()
        {
        }

        protected override void PopulateUrlTextBox(string url)
        {
        }

        protected override void UpdateMargin()
        {
            if (this.contentBrowser != null)
            {
                // No 30-unit offset, since this panel has no address strip.
                this.contentBrowser.Layout.Margin = this.NonClientMargin;
            }
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Hides the duplicate entry, and the base override then hides LayoutItem too.
            if (this.DuplicatePanelItem != null)
            {
                this.DuplicatePanelItem.Visible = false;
            }

            base.ShowContextMenu(contextMenu);
        }

        public override void Populate(PluginParameters args = null)
        {
            // Only a boxed true enables external link handling, and later Populate calls never
            // turn it off; it needs Initialize to have created contentBrowser first.
            if (args?.GetParam("ProcessLinkByExternalBrowser") is bool b && b)
            {
                this.contentBrowser.ProcessLinkByExternalBrowser = true;
            }

            base.Populate(args);
        }

        public void Navigate(string address)
        {
            if (this.contentBrowser != null)
            {
                this.contentBrowser.LoadHTML(address);
            }
            else
            {
                this.needToLoadInContentBrowser = address;
            }
        }

        public override void Initialize()
        {
            base.Initialize();
            // Lets pages open new windows, which the base panel does not set.
            this.contentBrowser.AllowOpenNewWindow = true;

            if (!string.IsNullOrEmpty(this.needToLoadInContentBrowser))
            {
                // Loads the pending address and clears it, so it is used only once.
                this.contentBrowser.LoadHTML(this.needToLoadInContentBrowser);
                this.needToLoadInContentBrowser = null;
            }
        }

        private void OnNavigated(string address)
        {
            // Does nothing when nobody has subscribed.
            this.Navigated?.Invoke(this, new BrowserEventArgs(address));
        }

        private void OnClosed()
        {
            // Passes a null address, since no page is involved in closing.
            this.Closed?.Invoke(this, new BrowserEventArgs(null));
        }
    }
}
