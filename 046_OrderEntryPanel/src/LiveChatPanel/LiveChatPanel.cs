/*
 * Hosts a support chat page in a panel. Initialize creates an embedded HTML control, Populate
 * loads the branding's live chat URL into it, and once the browser reports loading, the control's
 * width is briefly changed and restored. Dispose detaches the load handler before disposing the
 * control.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;


namespace LiveChatPanel
{
    public sealed class LiveChatPanel : Plugin
    {
        private IHTMLNativeControl innerBrowser;

        /// <summary>
        /// Registers the panel in the Support group, allows manual creation and turns the settings
        /// button off.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "LiveChatPanel",
                Title = loc.key("Support chat"),
                Group = PluginGroup.Support,
                ShortName = "HLP",
                SortIndex = 10,
                AllowSettings = false,
                HelpURL = "https://help.example/miscellaneous-panels/live-support",
                CustomProperties = new Dictionary<string, object>()
                {
                    {"ALLOW_MANUAL_CREATION", true}
                }
            };
        }

        public override bool AllowSaveTemplates => false;

        /// <summary>
        /// Two layout units wide and two high.
        /// </summary>
        public override Size DefaultSize => new Size(this.UnitSize.Width * 2, this.UnitSize.Height * 2);

        public override void Initialize()
        {
            base.Initialize();

            innerBrowser = Window.CreateHTMLControl("innerBrowser");
            innerBrowser.BrowserLoaded += InnerBrowser_BrowserLoaded;
    }

        protected override void OnLayoutUpdated()
        {
            // if you need to process position resizing - please, don't remove current implementation from the method
            base.OnLayoutUpdated();

            // The null check lets a layout update pass when the browser control does not exist.
            if (innerBrowser != null)
                innerBrowser.Layout.Margin = NonClientMargin;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            // Relies on Initialize having run first, since innerBrowser is not null-checked here.
            innerBrowser.LoadHTML(Application.Instance.BrandingInformation.LiveChatUrl);
        }

        public override void Dispose()
        {
            if (innerBrowser != null)
            {
                innerBrowser.BrowserLoaded -= InnerBrowser_BrowserLoaded;
                innerBrowser.Dispose();
            }

            // if you need to process control disposing - please, don't remove current implementation from the method
            base.Dispose();
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // Hides the layout and duplicate items before the base class shows the menu, so
            // neither is offered for this panel.
            if (this.LayoutItem != null)
                this.LayoutItem.Visible = false;

            if (this.DuplicatePanelItem != null)
                this.DuplicatePanelItem.Visible = false;

            base.ShowContextMenu(contextMenu);
        }

        private void InnerBrowser_BrowserLoaded(NativeWebBrowserEventArgs obj)
        {
            try
            {
                this.Window?.InvokeAsync(() =>
                {
                    // Setting a fixed width of 2 and then NaN changes the control's size and
                    // returns it to automatic sizing after the page has loaded. The change is
                    // queued on the window through InvokeAsync, and nothing is queued if Window is
                    // null.
                    this.innerBrowser.Layout.Width = 2;
                    this.innerBrowser.Layout.Width = double.NaN;
                    return true;
                });
            }
            catch (Exception e)
            {
                // Failures are only logged, so an exception does not leave the browser event.
                Core.Instance.Loggers.Log(e);
            }
        }
    }
}
