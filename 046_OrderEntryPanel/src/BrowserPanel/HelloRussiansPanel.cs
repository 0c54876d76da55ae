/*
 * Shows a fixed-size panel, built from the helloRussians.html template, that cannot be closed for
 * 30 seconds after it is initialized. Initialize records the start time and hooks the native
 * closing event, which cancels every close while allowClosing is false. Each async timer tick
 * writes the remaining seconds into the timeLabel element, and once 30 seconds have passed the
 * tick sets allowClosing and closes the window itself.
 */
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace BrowserPanel
{
    public class HelloRussiansPanel : Plugin
    {
        /// <summary>
        /// Stays default until Initialize runs, and the timer tick does nothing while it is unset.
        /// </summary>
        private DateTime initializeTime;
        private bool allowClosing;

        public override Size DefaultSize
        {
            get
            {
                return new Size(530, 600);
            }
        }

        public static PluginInfo GetInfo()
        {
            var Info = new PluginInfo()
            {
                //Required settings
                Name = "HelloRussiansPanel",        //Internal plugin name
                Title = string.Empty,        //Plugin title
                FolderName = "BrowserPanel",
                TemplateName = "helloRussians.html",
                AllowSettings = false,
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    AllowsTransparency = false,
                    ResizeMode = NativeResizeMode.NoResize,
                    HeaderVisible = true,
                    AllowMaximizeButton = false,
                    BrowserUsageType = BrowserUsageType.CefV84
                }
            };
            return Info;
        }

        public override void Initialize()
        {
            base.Initialize();
            this.Window.ClosingNative += this.Window_ClosingNative;
            this.Window.MinHeight = 300;
            this.Window.MinWidth = 600;
            this.initializeTime = DateTime.Now;
        }

        private void Window_ClosingNative(NativeCancelEventArgs obj)
        {
            // Cancels every close request, the user's included, until the timer sets allowClosing.
            if (!this.allowClosing)
            {
                obj.Cancel = true;
            }
        }

        public override void OnAsyncTimer()
        {
            base.OnAsyncTimer();

            if (this.initializeTime == default || this.Window == null)
            {
                return;
            }

            if ((DateTime.Now - this.initializeTime).TotalSeconds < 30)
            {
                // N0 rounds the remaining time: 12.6 seconds elapsed leaves 17.4, shown as "17".
                this.Window.Browser.UpdateHtml("timeLabel", HtmlAction.Text, $"В это трудно поверить, но... ({30 - (DateTime.Now - this.initializeTime).TotalSeconds:N0} секунд)");
            }
            else
            {
                // Must be set before Close, or Window_ClosingNative would cancel this close too.
                this.allowClosing = true;
                this.Window.Close();
            }
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();
            // A margin of 2 on every side of the active browser.
            this.GetActiveBrowser().Layout.Margin = new NativeThickness(2);
        }
    }
}
