/*
 * Base for alert monitor editing screens, in which a subclass assigns ViewModel and View before
 * calling this Initialize. Populate reads the "PARAMETER" argument, sets the window title and
 * hands the argument to the view model. An existing IAlertMonitor opens the screen for editing,
 * while AlertMonitorParameters opens it for a new monitor. While the window is visible, a
 * one-second timer keeps the view model's description current. The timer stops when the window is
 * hidden and restarts when it is shown.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Threading;

using AlertsManagerPanel.ViewModel;
using AlertsManagerPanel.Views;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;

namespace AlertsManagerPanel
{
    public abstract class AlertMonitorScreen : Plugin
    {
        protected AlertMonitorViewModel ViewModel;
        protected AlertMonitorView View;

        private readonly System.Threading.Timer timer;

        public override Size DefaultSize => new(816, 516);

        protected AlertMonitorScreen()
        {
            // Created with no due time or period, so it stays idle until StartTimer; its callbacks
            // run on thread-pool threads.
            this.timer = new System.Threading.Timer(this.OnTimerCallback);
        }

        public override void Initialize()
        {
            base.Initialize();

            this.Window.VisibleChangedNative += this.WindowOnVisibleChangedNative;
            this.StartTimer();
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            var parameter = args?.GetParam("PARAMETER");

            if(parameter == null)
                return;

            // An existing monitor is checked first, giving a title such as "Price alert edit".
            if(parameter is IAlertMonitor alertMonitor)
            {
                this.CustomTitle = loc._($"{GetAlertMonitorName(alertMonitor.Type)} edit");
                this.ViewModel.Populate(alertMonitor);

                return;
            }

            // Any other parameter type leaves the screen unpopulated.
            if(parameter is not AlertMonitorParameters alertMonitorParameters)
                return;

            this.CustomTitle = loc._($"New {GetAlertMonitorName(alertMonitorParameters.AlertMonitorType).ToLowerInvariant()}");
            this.ViewModel.Populate(alertMonitorParameters);

            // Appends " alert" unless the description already contains lowercase "alert". For
            // example, "Price" becomes "Price alert", and for a new monitor the title reads "New
            // price alert".
            static string GetAlertMonitorName(AlertMonitorType alertMonitorType)
            {
                string result = alertMonitorType.GetDescription();
                if(!result.Contains("alert"))
                    return result + " alert";

                return result;
            }
        }

        public override void Localize()
        {
            this.View.Localize();

            base.Localize();
        }

        public override void Dispose()
        {
            if (this.Window != null)
                this.Window.VisibleChangedNative -= this.WindowOnVisibleChangedNative;
            this.timer.Dispose();
            this.View.Dispose();
            base.Dispose();
        }

        protected void OnCancel(object obj)
        {
            this.Window.Close(PluginClosingContext.CloseRequestByConnectPluginToPrams);
        }

        private void OnTimerCallback(object state)
        {
            this.ViewModel.UpdateDescription();
        }

        private void WindowOnVisibleChangedNative(INativeWindow obj)
        {
            if(this.Window.IsVisibleNative)
                this.StartTimer();
            else
                this.StopTimer();
        }

        private void StartTimer()
        {
            // The first tick comes one second after starting, then one every second.
            this.timer.Change(TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(1));
        }

        private void StopTimer()
        {
            // Timeout.Infinite pauses the timer without disposing it, so StartTimer can resume it
            // later.
            this.timer.Change(Timeout.Infinite, Timeout.Infinite);
        }
    }
}
