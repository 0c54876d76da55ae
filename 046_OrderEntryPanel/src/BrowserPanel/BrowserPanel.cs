/*
 * Hosts a web page inside a platform panel, with an address text box and back, forward and refresh
 * buttons bound to elements of the panel's own HTML. Initialize creates the native HTML control
 * and wires the text box, and Populate then picks the start address, normalises it with BuildUrl
 * and loads it on the window thread. Addresses typed into the box go through the same BuildUrl
 * path, and when a page finishes loading its address is written back into the box. The
 * processingValueChanged flag keeps that write-back from starting another load. currentURL is
 * saved and restored through a hidden "uri" setting.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Net.Http;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace BrowserPanel
{
    public class BrowserPanel : Plugin
    {
        /// <summary>
        /// Used only when neither a PARAMETER nor an earlier or restored address is available.
        /// </summary>
        private const string DEFAULT_WEB_PAGE = "https://google.com";

        /// <summary>
        /// Protected so derived panels can drive the browser; it is created in Initialize, so it is
        /// null before then, which is why Dispose and UpdateMargin check it.
        /// </summary>
        protected IHTMLNativeControl contentBrowser;
        private TextBoxViewController urlTextBoxController;
        private string currentURL;
        /// <summary>
        /// Re-entrancy guard set while code itself writes the text box or handles its change, so
        /// ValueChanged ignores those updates.
        /// </summary>
        private bool processingValueChanged;

        public static PluginInfo GetInfo()
        {
            PluginInfo Info = new PluginInfo()
            {
                //Required settings
                Name = "BrowserPanel",        //Internal plugin name
                Title = loc.key("Browser"),        //Plugin title
                Group = PluginGroup.Panels,           //Plugin group (Strategies, Connection or others)
                ShortName = "WWW",                    //Unique short plugin name. Used in plugin pinning.
                SortIndex = 60,
                AllowSettings = false,
                CustomProperties = new Dictionary<string, object>()
                {
                    { "ALLOW_MANUAL_CREATION", true }
                }
            };
            return Info;
        }

        public override Size DefaultSize
        {
            get
            {
                // Two grid units wide and two high.
                return new Size(UnitSize.Width * 2, UnitSize.Height * 2);
            }
        }

        public override void Initialize()
        {
            base.Initialize();

            // Must run before InitializeUrlTextBox and before any Populate call, since both paths
            // dereference contentBrowser.
            this.contentBrowser = this.Window.CreateHTMLControl("contentBrowser");
            this.contentBrowser.BrowserLoaded += this.ContentBrowser_BrowserLoaded;
            this.contentBrowser.SupressHistoryForwarding = false;

            this.InitializeUrlTextBox();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            this.PopulateButtons();

            // Precedence is: a well-formed absolute PARAMETER, then an address already held from
            // Settings or an earlier Populate, then the default. For example, a PARAMETER of
            // "example.org" is not absolute, so it is ignored, and with no held address the
            // default page loads.
            string param = args?.GetParam("PARAMETER") as string;

            if (!string.IsNullOrEmpty(param) && Uri.IsWellFormedUriString(param, UriKind.Absolute))
            {
                this.currentURL = param;
            }
            else if (string.IsNullOrEmpty(this.currentURL))
            {
                this.currentURL = DEFAULT_WEB_PAGE;
            }

            // When the address is not already absolute, BuildUrl can send blocking HEAD requests
            // here on the calling thread.
            var buildURL = BuildUrl(this.currentURL);
            this.PopulateUrlTextBox(buildURL);

            var title = args?.GetParam("TITLE") as string;
            if (title != null)
            {
                this.CustomTitle = title;
            }

            // The load is queued to a background task that immediately marshals back to the window
            // thread; the null check skips it if the window is gone.
            Task.Factory.StartNew(() =>
            {
                this.Window?.Invoke(() =>
                {
                    this.contentBrowser.LoadHTML(buildURL);
                });
            });
        }

        public override void Dispose()
        {
            if (this.contentBrowser != null)
            {
                // Unsubscribing before disposal keeps a late BrowserLoaded from reaching this
                // panel.
                this.contentBrowser.BrowserLoaded -= this.ContentBrowser_BrowserLoaded;
                this.contentBrowser.Dispose();
            }

            base.Dispose();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            this.UpdateMargin();
        }

        protected virtual void InitializeUrlTextBox()
        {
            this.urlTextBoxController = new TextBoxViewController(this.Window.Browser, "textBox");
            this.urlTextBoxController.Initialize();
            this.urlTextBoxController.ValueChanged += this.UrlTextBoxController_ValueChanged;
        }

        protected virtual void UpdateMargin()
        {
            if (this.contentBrowser != null)
            {
                // Leaves a 30-unit strip at the top, below the non-client area, above the browser.
                this.contentBrowser.Layout.Margin = this.NonClientMargin.AddTop(30);
            }
        }

        protected virtual void ContentBrowser_BrowserLoaded(NativeWebBrowserEventArgs e)
        {
            try
            {
                this.Window?.InvokeAsync(() =>
                {
                    // Setting the width to 2 and then back to NaN (auto) changes the layout twice,
                    // so the control is measured again after the page loads.
                    this.contentBrowser.Layout.Width = 2;
                    this.contentBrowser.Layout.Width = double.NaN;

                    // Guarded so that putting the loaded address into the box does not raise
                    // ValueChanged into a second load.
                    this.processingValueChanged = true;
                    try
                    {
                        this.urlTextBoxController.Text = this.contentBrowser.Address;
                    }
                    finally
                    {
                        this.processingValueChanged = false;
                    }

                    return true;
                });
            }
            catch (Exception exception)
            {
                // Exceptions thrown while scheduling the callback are only logged.
                Core.Instance.Loggers.Log(exception);
            }
        }

        protected virtual void PopulateButtons()
        {
            this.Window.Browser.AddEventHandler("nextButton", "onclick", this.NextButton_KeyDown);
            this.Window.Browser.AddEventHandler("prevButton", "onclick", this.PrevButton_KeyDown);
            this.Window.Browser.AddEventHandler("refreshButton", "onclick", this.RefreshButton_KeyDown);

            // Both history buttons are disabled on every Populate.
            this.Window.Browser.UpdateHtml("prevButton", HtmlAction.Disabled, "true");
            this.Window.Browser.UpdateHtml("nextButton", HtmlAction.Disabled, "true");
        }

        protected virtual void PopulateUrlTextBox(string url)
        {
            this.urlTextBoxController.Text = url;
            this.urlTextBoxController.Focus();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = base.Settings;
                // Hidden, so the address is stored with the panel without showing in the settings
                // UI; the setter below reads it back before the next Populate.
                settings.Add(new SettingItemString("uri", this.currentURL) { VisibilityMode = VisibilityMode.Hidden });
                return settings;
            }
            set
            {
                base.Settings = value;
                foreach (var item in value)
                {
                    if (item.Name == "uri")
                    {
                        this.currentURL = (string)item.Value;
                    }
                }
            }
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Hides the LayoutItem menu entry before the base builds the menu.
            if (this.LayoutItem != null)
            {
                this.LayoutItem.Visible = false;
            }

            base.ShowContextMenu(contextMenu);
        }

        private void UrlTextBoxController_ValueChanged(ViewController viewController)
        {
            // Skips changes made by BrowserLoaded's write-back or from inside this handler.
            if (this.processingValueChanged)
            {
                return;
            }

            this.processingValueChanged = true;
            try
            {
                // BuildUrl runs synchronously on the event's thread, including any HEAD requests;
                // the stored address is the normalised one.
                var correctUri = BuildUrl((viewController as TextBoxViewController).Text);
                this.currentURL = correctUri;
                // Unlike Populate, this load runs on a thread-pool thread rather than through
                // Window.Invoke.
                Task.Run(() => this.contentBrowser.LoadHTML(correctUri));
            }
            finally
            {
                this.processingValueChanged = false;
            }
        }

        private void PrevButton_KeyDown(string elementId, object args)
        {
            this.contentBrowser.GoBack();
        }

        private void NextButton_KeyDown(string elementId, object args)
        {
            this.contentBrowser.GoForward();
        }

        private void RefreshButton_KeyDown(string elementId, object args)
        {
            this.contentBrowser.Refresh(true);
        }

        private static string BuildUrl(string str)
        {
            if (Uri.IsWellFormedUriString(str, UriKind.Absolute))
            {
                return str;
            }

            string uri;
            try
            {
                uri = new UriBuilder("https", str).Uri.ToString();
                if (!IsPageExists(uri))
                {
                    uri = new UriBuilder("http", str).Uri.ToString();
                    if (!IsPageExists(uri))
                    {
                        uri = SearchInGoogle(str);
                    }
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception, "Fail to build Uri. ");
                uri = SearchInGoogle(str);
            }

            return uri;
        }

        private static string SearchInGoogle(string str)
        {
            // The text is escaped, and encoded spaces become plus signs, so "a b" gives "a%20b"
            // and then "a+b".
            return "https://www.google.com.ua/search?q=" + Uri.EscapeDataString(str).Replace("%20", "+");
        }

        /// <summary>
        /// Sends a synchronous HEAD with a new HttpClient for each call; only a 2xx status counts,
        /// and any exception, including a network failure, yields false.
        /// </summary>
        private static bool IsPageExists(string url)
        {
            try
            {
                using (HttpClient httpClient = new HttpClient())
                {
                    var result = httpClient.Send(new HttpRequestMessage(HttpMethod.Head, url));
                    return result.IsSuccessStatusCode;
                }
            }
            catch
            {
                return false;
            }
        }
    }
}
