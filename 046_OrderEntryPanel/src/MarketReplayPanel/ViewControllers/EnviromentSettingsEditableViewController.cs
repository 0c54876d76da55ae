/*
 * Edits the replay environment parameters held by an IPlayerParams object: a from/to date range,
 * an optional separate quote-generation start time, and the list of symbols to replay.
 * OnInitialize creates child controls bound to fixed HTML ids and subscribes to them and to the
 * parameter object. OnPopulate then fills them, so Initialize must come before Populate. Picker
 * edits are converted from the selected time zone to UTC and written back, while RangeChanged and
 * SymbolItemsChanged from the parameter object refresh the pickers and rebuild the symbol rows.
 * The symbol-row buttons, the add button and the settings button either call the parameter object
 * or open the settings screen plugin.
 */
using HistoryData;
using MarketReplayPanel.Business;
using SimulationEnvironmentControls.Models;
using SimulationEnvironmentControls.ViewControllers;
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace MarketReplayPanel.ViewControllers
{
    internal sealed class EnviromentSettingsEditableViewController : ViewController, ILocalizable
    {
        /// <summary>
        /// HTML element that holds one row per symbol; it is emptied before the rows are rebuilt.
        /// </summary>
        private const string HTML_ID_SYMBOLS_WRAPPER = "symbols_wrapper";
        private DateTimeViewController fromDateTimeViewController;
        private DateTimeViewController toDateTimeViewController;
        private CheckBoxViewController useQuoteGenDateTimeViewController;
        private DateTimeViewController quoteGenDateTimeViewController;
        private ButtonViewController settingsButtonController;
        /// <summary>
        /// One controller per symbol row currently shown, rebuilt whenever the symbol list is
        /// repopulated; they are owned here and disposed in ClearSymbolControllers.
        /// </summary>
        private readonly IList<SymbolItemViewController> symbolItemsViewControllers;
        private ButtonViewController addSymbolViewController;
        private readonly IPlayerParams backtestStarter;
        /// <summary>
        /// Set while this class writes a range value to backtestStarter, so a RangeChanged raised
        /// during that write does not repopulate the pickers with the value just entered.
        /// </summary>
        private bool ignoreRangeChanged;

#pragma warning disable CS8618
        /// <summary>
        /// Only stores the dependencies; the child controls are created later in OnInitialize,
        /// which is why the nullable warning is suppressed around the constructor.
        /// </summary>
        public EnviromentSettingsEditableViewController(
            IHtmlBindable bindedObject,
            IPlayerParams backtestStarter)
            : base(bindedObject, "backtest_enviroment_on_run")
#pragma warning restore CS8618
        {
            this.symbolItemsViewControllers = new List<SymbolItemViewController>();
            this.backtestStarter = backtestStarter;
        }

        /// <summary>
        /// Reads useQuoteGenDateTimeViewController, which exists only after OnInitialize, so
        /// Localize must not run before initialization.
        /// </summary>
        public void Localize()
        {
            this.useQuoteGenDateTimeViewController.Label = loc._("Start replaying from");
        }

        #region ViewController implementation

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Subscribed here and removed in Dispose; both handlers rebuild part of the view from
            // the current state of backtestStarter.
            this.backtestStarter.SymbolItemsChanged += BacktestStarter_SymbolItemsChanged;
            this.backtestStarter.RangeChanged += BacktestStarter_RangeChanged;

            this.fromDateTimeViewController = new DateTimeViewController(this.BindedObject, "fromDateTime");
            this.fromDateTimeViewController.Initialize();
            this.fromDateTimeViewController.ValueChanged += this.FromTimeViewController_ValueChanged;
            this.toDateTimeViewController = new DateTimeViewController(this.BindedObject, "toDateTime");
            this.toDateTimeViewController.Initialize();
            this.toDateTimeViewController.ValueChanged += this.ToTimeViewController_ValueChanged;
            this.useQuoteGenDateTimeViewController = new CheckBoxViewController(this.BindedObject, "use_quote_generation_start");
            this.useQuoteGenDateTimeViewController.Initialize();
            this.useQuoteGenDateTimeViewController.ValueChanged += this.UseQuoteGenDateTimeViewController_ValueChanged;
            this.quoteGenDateTimeViewController = new DateTimeViewController(this.BindedObject, "quote_generation_start");
            this.quoteGenDateTimeViewController.Initialize();
            this.quoteGenDateTimeViewController.ValueChanged += this.QuoteGenDateTimeViewController_ValueChanged;

            this.settingsButtonController = new ButtonViewController(this.BindedObject, "environment_settings");
            this.settingsButtonController.Initialize();
            this.settingsButtonController.Click += this.SettingsButtonController_Click;

            this.addSymbolViewController = new ButtonViewController(this.BindedObject, "add_symbol_to_enviroment");
            this.addSymbolViewController.Initialize();
            this.addSymbolViewController.Click += this.AddSymbolViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Range controls come first, then the symbol rows, then the add button; each date
            // control is populated before its value is assigned.
            this.PopulateRangeData();
            this.PopulateSymbolControllers();
            this.addSymbolViewController.Populate();
        }

        public override void Dispose()
        {
            this.backtestStarter.SymbolItemsChanged -= BacktestStarter_SymbolItemsChanged;
            this.backtestStarter.RangeChanged -= BacktestStarter_RangeChanged;

            base.Dispose();
        }

        #endregion

        private void PopulateRangeData()
        {
            this.fromDateTimeViewController.Populate();
            // backtestStarter keeps times in UTC; the pickers show them in the user's selected
            // time zone, and the ValueChanged handlers convert them back.
            this.fromDateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.backtestStarter.From);

            this.toDateTimeViewController.Populate();
            this.toDateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.backtestStarter.To);

            this.useQuoteGenDateTimeViewController.Populate();
            this.useQuoteGenDateTimeViewController.Checked = this.backtestStarter.UseSepareteQuoteGenerationStartDateTime;

            this.quoteGenDateTimeViewController.Populate();
            // The quote-generation picker can be edited only while the checkbox is on;
            // UseQuoteGenDateTimeViewController_ValueChanged keeps the two in step after this.
            this.quoteGenDateTimeViewController.Enabled = this.backtestStarter.UseSepareteQuoteGenerationStartDateTime;
            this.quoteGenDateTimeViewController.SelectedDate = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.backtestStarter.QuoteGenerationStartDateTime);
        }

        private void PopulateSymbolControllers()
        {
            // Detaches and disposes the old rows before creating new ones, so stale rows stop
            // calling back into this class.
            this.ClearSymbolControllers();

            // Also clears the rendered markup of the wrapper before the new rows are added to it.
            BindedObject.UpdateHtml(HTML_ID_SYMBOLS_WRAPPER, HtmlAction.Inner, "");
            foreach (var symbolItem in backtestStarter.SymbolItems)
            {
                // The as cast yields null for any item that is not a SymboltemMarketReplay.
                var controller = new SymbolItemViewController(BindedObject, HTML_ID_SYMBOLS_WRAPPER, symbolItem as SimulationEnvironmentControls.Models.SymboltemMarketReplay);
                controller.Initialize();
                controller.RemoveSymbolItem += Controller_RemoveSymbolItem;
                controller.RequestSettingsForSymbolItem += Controller_RequestSettingsForSymbolItem;
                controller.Populate();
                this.symbolItemsViewControllers.Add(controller);
            }
        }

        private void ClearSymbolControllers()
        {
            foreach (var obj in this.symbolItemsViewControllers)
            {
                obj.RemoveSymbolItem -= Controller_RemoveSymbolItem;
                obj.RequestSettingsForSymbolItem -= Controller_RequestSettingsForSymbolItem;
                obj.Dispose();
            }
            this.symbolItemsViewControllers.Clear();
        }

        private void BacktestStarter_SymbolItemsChanged()
        {
            this.PopulateSymbolControllers();
        }

        private void BacktestStarter_RangeChanged()
        {
            // True only while one of the picker handlers below is writing a range value to
            // backtestStarter.
            if (this.ignoreRangeChanged == true)
                return;

            this.PopulateRangeData();
        }

        #region Event Handling

        private void FromTimeViewController_ValueChanged(ViewController viewController)
        {
            try
            {
                // The finally block resets the flag even if the conversion or the setter throws,
                // so later range changes from elsewhere still refresh the pickers.
                ignoreRangeChanged = true;
                this.backtestStarter.From = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(this.fromDateTimeViewController.SelectedDate.Value);
            }
            finally
            {
                ignoreRangeChanged = false;
            }
        }

        private void ToTimeViewController_ValueChanged(ViewController viewController)
        {
            try
            {
                ignoreRangeChanged = true;
                this.backtestStarter.To = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(this.toDateTimeViewController.SelectedDate.Value);
            }
            finally
            {
                ignoreRangeChanged = false;
            }
        }

        private void UseQuoteGenDateTimeViewController_ValueChanged(ViewController viewController)
        {
            // Writes the checkbox state, then reads it back from backtestStarter to set whether
            // the picker is enabled.
            this.backtestStarter.UseSepareteQuoteGenerationStartDateTime = this.useQuoteGenDateTimeViewController.Checked;
            this.quoteGenDateTimeViewController.Enabled = this.backtestStarter.UseSepareteQuoteGenerationStartDateTime;
        }

        private void QuoteGenDateTimeViewController_ValueChanged(ViewController viewController)
        {
            try
            {
                ignoreRangeChanged = true;
                this.backtestStarter.QuoteGenerationStartDateTime = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(this.quoteGenDateTimeViewController.SelectedDate.Value);
            }
            finally
            {
                ignoreRangeChanged = false;
            }
        }

        private void SettingsButtonController_Click(object sender, EventArgs e)
        {
            this.OpenSettingsScreen();
        }

        /// <summary>
        /// defaultGroup stays null when the screen is opened from the settings button; from a
        /// symbol row it carries that row's group name. The plugin receives backtestStarter under
        /// ICUSTOMIZABLE and this controller's ElementId as the marker.
        /// </summary>
        private void OpenSettingsScreen(string defaultGroup = null)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Marker = this.ElementId,
                Parameters = new PluginParameters("ICUSTOMIZABLE", this.backtestStarter)
                    .Add("TITLE", "Backtesting environment settings")
                    .Add("PARAMETER", defaultGroup)
            });
        }

        /// <summary>
        /// Only forwards the request; rows are rebuilt here only by OnPopulate or when
        /// backtestStarter raises SymbolItemsChanged.
        /// </summary>
        private void Controller_RemoveSymbolItem(SymbolItem obj)
        {
            this.backtestStarter.RemoveSymbol(obj);
        }

        private void Controller_RequestSettingsForSymbolItem(SymbolItem obj)
        {
            // Builds the group name from the symbol name plus the connection name in brackets,
            // e.g. "ABC (Feed1)". If no connection matches the id, ?. yields null, concatenation
            // treats it as empty, and the result is "ABC ()".
            this.OpenSettingsScreen(obj.Symbol.Name + " (" + Core.Instance.Connections[obj.Symbol.ConnectionId]?.Name + ")");
        }

        private void AddSymbolViewController_Click(object sender, EventArgs e)
        {
            // Adds the symbol through backtestStarter; no row is created here, and a new one
            // appears only when SymbolItemsChanged triggers a rebuild.
            this.backtestStarter.AddSymbol();
        }

        #endregion
    }
}
