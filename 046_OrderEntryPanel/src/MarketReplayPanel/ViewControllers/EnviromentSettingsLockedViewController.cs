/*
 * Shows the replay environment read-only while playback runs: labels for the range ends, a
 * progress bar, and one locked row for each symbol item whose Symbol is set. OnPopulate writes the
 * range labels and rebuilds the rows. OnAsyncTimer updates the current-time label and the progress
 * fraction from backtestStarter.CurrentProgressValue. Initialize must run before Populate or
 * OnAsyncTimer, because both use the progress bar created there.
 */
using HistoryData;
using MarketReplayPanel.Business;
using SimulationEnvironmentControls.Models;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace MarketReplayPanel.ViewControllers
{
    internal sealed class EnviromentSettingsLockedViewController : ViewController
    {
        private ProgressBarViewController progressBarViewController;
        private readonly IPlayerParams backtestStarter;
        /// <summary>
        /// Rows owned by this controller; they are disposed and cleared before each rebuild.
        /// </summary>
        private readonly IList<ViewController> symbolItemViewControllers;

#pragma warning disable CS8618
        public EnviromentSettingsLockedViewController(IHtmlBindable bindedObject, IPlayerParams backtestStarter)
            : base(bindedObject, "backtest_enviroment_on_stop")
#pragma warning restore CS8618
        {
            this.backtestStarter = backtestStarter;
            this.symbolItemViewControllers = new List<ViewController>();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.progressBarViewController = new ProgressBarViewController(BindedObject, "history_play_progress");
            this.progressBarViewController.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.progressBarViewController.Populate();

            var fromDateTimeUTC = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.backtestStarter.From);
            BindedObject.UpdateHtml("fromDateTimeProgressLabel", HtmlAction.Inner, Core.Instance.TimeUtils.GetFormatedDateTime(fromDateTimeUTC));

            var toDateTimeUTC = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.backtestStarter.To);
            BindedObject.UpdateHtml("toDateTimeProgressLabel", HtmlAction.Inner, Core.Instance.TimeUtils.GetFormatedDateTime(toDateTimeUTC));

            PopulateSymbolControllers();
        }

        public void OnAsyncTimer()
        {
            var currentValue = this.backtestStarter.CurrentProgressValue;
            // A null progress value leaves the label and the bar at their last values.
            if (currentValue != null)
            {
                BindedObject.UpdateHtml("currentDateTimeProgressLabel"
                    , HtmlAction.Inner
                    , Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(currentValue.LastQuoteTime)));

                // Fraction of the range already played, as elapsed ticks over total ticks. The 1f
                // makes the division floating-point; long division would give 0 until the end is
                // reached. Example: From 10:00, To 12:00 and a last quote at 11:30 give 90/120 =
                // 0.75.
                progressBarViewController.ProgressPrecent = ((currentValue.LastQuoteTime - this.backtestStarter.From).Ticks * 1f / (this.backtestStarter.To - this.backtestStarter.From).Ticks);
            }
        }

        private void PopulateSymbolControllers()
        {
            this.ClearSymbolControllers();

            // Empties the container so that a repeated Populate does not leave rows from the
            // previous pass.
            BindedObject.UpdateHtml("symbols_locked_wrapper", HtmlAction.Inner, "");
            foreach (var symbolItem in backtestStarter.SymbolItems)
            {
                // Items without a Symbol get no row.
                if (symbolItem.Symbol != null)
                {
                    var controller = new SymbolItemLockedViewController(BindedObject, symbolItem as SimulationEnvironmentControls.Models.SymboltemMarketReplay, backtestStarter);
                    controller.Initialize();
                    controller.Populate();
                    this.symbolItemViewControllers.Add(controller);
                }
            }
        }

        private void ClearSymbolControllers()
        {
            foreach (var obj in this.symbolItemViewControllers)
            {
                obj.Dispose();
            }
            this.symbolItemViewControllers.Clear();
        }
    }
}
