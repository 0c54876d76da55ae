/*
 * Shows a deal ticket window with a title and either label-value rows or a single description
 * line. Buttons copy that text or close the window. Populate fills the HTML from its parameters
 * and records the text that the copy button later puts on the clipboard. Initialize must run
 * first, because Populate uses the button controllers it creates.
 */
extern alias Host;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace DealTicketDetailInfoPlugin
{
    public sealed class DealTicketDetailInfoPlugin : Plugin
    {
        private ButtonViewController closeButtonViewController;
        private ButtonViewController copyButtonViewController;
        /// <summary>
        /// Plain text for the clipboard, set by Populate from whichever PARAMETER2 form was given.
        /// </summary>
        private string description;
        public static PluginInfo GetInfo() => new PluginInfo()
        {
            Name = "DealTicketDetailInfoPlugin",
            Title = "Deal ticket",
            WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
            {
                HeaderVisible = true,
            }
        };

        public override Size DefaultSize => new Size(341, 100);

        public override void Initialize()
        {
            base.Initialize();

            closeButtonViewController = new ButtonViewController(Window.Browser, "close");
            closeButtonViewController.Initialize();
            closeButtonViewController.Click += CloseButtonViewController_Click;

            copyButtonViewController = new ButtonViewController(Window.Browser, "copy");
            copyButtonViewController.Initialize();
            copyButtonViewController.Click += CopyButtonViewController_Click;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            string label = string.Empty;

            // The title is replaced only when PARAMETER is a string. Otherwise label stays empty
            // and is what the empty-security fallback below uses.
            if (args?.GetParam("PARAMETER") is string advice)
            {
                label = advice;
                this.Window.Browser.UpdateHtml("window_title", HtmlAction.SetContent, label);
            }

            this.Window.Browser.UpdateHtml("info_block", HtmlAction.SetContent, string.Empty);

            // Each item gets its own template instance with id dealTicket{i}, whose label and
            // value children are filled. description joins all the pairs: items A=1 and B=2 give
            // "A : 1 B : 2 ". An empty list matches neither branch, so description keeps its
            // previous value.
            if(args?.GetParam("PARAMETER2") is IList<DealTicketItem> items&& items.Any())
            {
                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < items.Count; i++)
                {
                    this.Window.Browser.InsertTemplate(templateName: "deal_ticket_item",
                                     elementId: $"dealTicket{i}",
                                     parentNodeId: null,
                                     position: HtmlInsertPosition.BeforeEnd);

                    this.Window.Browser.UpdateHtml($"dealTicket{i}:label", HtmlAction.SetContent, items[i].Key);
                    this.Window.Browser.UpdateHtml($"dealTicket{i}:value", HtmlAction.SetContent, items[i].FormattedValue);
                    sb.Append($"{items[i].Key} : {items[i].FormattedValue} ");
                }
                description = sb.ToString();

                // Adding class none hides the single description line while rows are shown; the
                // string branch removes the class again.
                this.Window.Browser.UpdateHtml("deal_ticket_description",HtmlAction.AddClass,"none");
            }
            else if (args?.GetParam("PARAMETER2") is string security)
            {
                // An empty security string falls back to the title label. Description is set to
                // the displayed text.
                if(string.IsNullOrEmpty(security))
                {
                    security = label;
                }
                description = security;
                this.Window.Browser.UpdateHtml("deal_ticket_description_label", HtmlAction.SetContent, security);
                this.Window.Browser.UpdateHtml("deal_ticket_description", HtmlAction.RemoveClass, "none");
            }
            this.closeButtonViewController.Populate();
            this.copyButtonViewController.Populate();
            // Sizing comes last so the window fits the content just written.
            this.AutoSizeWindowToHTMLContent(null);
        }

        public override void Dispose()
        {
            // The null checks cover Dispose being called without a prior Initialize.
            if (this.closeButtonViewController != null)
            {
                this.closeButtonViewController.Dispose();
                this.closeButtonViewController.Click -= CloseButtonViewController_Click;
            }

            if (this.copyButtonViewController != null)
            {
                this.copyButtonViewController.Dispose();
                this.copyButtonViewController.Click -= CopyButtonViewController_Click;
            }

        
            base.Dispose();
        }

        private void CopyButtonViewController_Click(object sender, EventArgs e)
        {
            try
            {
                // The text is read at click time, and the clipboard write is queued on the
                // application dispatcher. The empty catch discards any exception thrown by that
                // call.
                string info = this.description;
                Host::TradingPlatform.PresentationLayer.Application.Instance.Dispatcher.InvokeAsync(() =>
                {
                    this.Window.ClipboardManager.SetTextToClipboard(info);
                    return true;
                });
            }
            catch { }
        }

        private void CloseButtonViewController_Click(object sender, EventArgs e)
        {
            this.Window.Close();
        }
    }

}
