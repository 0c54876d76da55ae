/*
 * Shows a dialog for setting up a history export request: symbol, history aggregation with its
 * settings, and a From/To time range. Initialize creates the view controllers, and Populate must
 * run after it because it fills those controllers from a HistoryRequestParameters object and
 * callbacks passed in by the caller. Each control's change handler writes its value straight back
 * into that same shared request object. The OK button validates the object, hands it to the
 * caller's callback and closes the window, while Cancel closes it without invoking the callback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers.DateTimeViewController;

namespace HistoryExporterPlugin.TaskSetupPlugin
{
    public sealed class TaskSetupPlugin : TradingPlatform.PresentationLayer.Plugins.Plugin, ILocalizable
    {
        private SymbolLookupViewController symbolLookup;
        private DropDownViewController aggregationDropDown;
        private SettingItemContainerViewController settingsContainer;
        private DateTimeViewController fromDatePicker;
        private DateTimeViewController toDatePicker;
        private ButtonViewController okButton;
        private ButtonViewController cancelButton;
        /// <summary>
        /// The request object supplied through "PARAMETER" is edited in place by every handler, and
        /// this same instance is what the callback receives, so the caller sees all edits.
        /// </summary>
        private HistoryRequestParameters historyParameters;
        private Action<HistoryRequestParameters> callback;
        /// <summary>
        /// Runs last in validation; it rejects a request by throwing, and the exception text is
        /// shown to the user like the built-in checks.
        /// </summary>
        private Action<HistoryRequestParameters> customValidation;
        private bool enabledSymbolSelection = true;
        private bool filterHistoryTypesBySymbol;

        /// <summary>
        /// Static metadata used to open the plugin: its HTML layout template, folder, icon, and a
        /// native window centered on screen with a visible header.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            PluginInfo info = new PluginInfo();
            info.Name = "TaskSetupPlugin";
            info.Title = loc.key("New task");
            info.TemplateName = "newTaskLayout.html";
            info.FolderName = "HistoryExporterPlugin";
            info.IconName = "import_symbol_icon.ico";
            info.WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen) {
                WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterOnScreen,
                HeaderVisible = true
            };
            return info;
        }

        public override System.Drawing.Size DefaultSize => new System.Drawing.Size(340, 360);

        /// <summary>
        /// Each controller is bound to an element id in the window's browser, and its event is
        /// subscribed here so Dispose can unsubscribe the same handlers.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            symbolLookup = new SymbolLookupViewController(Window.Browser, nameof(symbolLookup));
            symbolLookup.Initialize();
            symbolLookup.AddHistoricaSymbols = true;
            symbolLookup.ValueChanged += SymbolLookup_ValueChanged;
            aggregationDropDown = new DropDownViewController(Window.Browser, nameof(aggregationDropDown));
            aggregationDropDown.Initialize();
            aggregationDropDown.ValueChanged += AggregationDropDown_ValueChanged;
            settingsContainer = new SettingItemContainerViewController(Window.Browser, "settings-container");
            settingsContainer.ValueChanged += SettingsContainer_ValueChanged;
            fromDatePicker = new DateTimeViewController(Window.Browser, "fromDate");
            fromDatePicker.Initialize();
            fromDatePicker.ValueChanged += FromDatePicker_ValueChanged;
            toDatePicker = new DateTimeViewController(Window.Browser, "toDate");
            toDatePicker.Initialize();
            toDatePicker.ValueChanged += ToDatePicker_ValueChanged;
            okButton = new ButtonViewController(Window.Browser, "ok");
            okButton.Initialize();
            okButton.Click += OkButton_Click;
            cancelButton = new ButtonViewController(Window.Browser, "cancel");
            cancelButton.Initialize();
            cancelButton.Click += CancelButton_Click;
        }

        /// <summary>
        /// The "PARAMETER" request must be present and carry an Aggregation, because the
        /// aggregation and date steps below dereference it without a null check. Optional keys
        /// whose values have the wrong type are ignored and keep their defaults.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);
            if (args.GetParam("PARAMETER") is HistoryRequestParameters historyParametersParameter) {
                historyParameters = historyParametersParameter;
            }
            if (args.GetParam("CALLBACK") is Action<HistoryRequestParameters> callbackParam) {
                callback = callbackParam;
            }
            if (args.GetParam("CustomValidation") is Action<HistoryRequestParameters> customValidationParam) {
                customValidation = customValidationParam;
            }
            if (args.GetParam("filterHistoryTypesBySymbol") is bool filterHistoryParam) {
                filterHistoryTypesBySymbol = filterHistoryParam;
            }
            if (args.GetParam("enabledSymbolSelection") is bool enabledSymbolSelectionParam) {
                enabledSymbolSelection = enabledSymbolSelectionParam;
            }
            // A missing or non-string "TITLE" leaves CustomTitle null; Localize later applies it
            // through UpdateTitle.
            CustomTitle = args?.GetParam("TITLE") as string;
            if (args.GetParam("AddHistoricaSymbols") is bool addHistoricaSymbolsParam) {
                symbolLookup.AddHistoricaSymbols = addHistoricaSymbolsParam;
            }
            symbolLookup.Populate();
            // A request without a symbol falls back to the first symbol known to Core, or null if
            // there are none.
            symbolLookup.SelectedSymbol = historyParameters?.Symbol ?? Core.Instance.Symbols.FirstOrDefault();
            // aggregation
            IEnumerable<HistoryAggregation> supportedAggregations = Core.Instance.HistoryAggregations.All;
            // The allowed list is matched against aggregation titles, while the combo items below
            // store the aggregation Name as their value, and that Name is what the change handler
            // uses to look it up.
            if (args.GetParam("PARAMETER2") is IEnumerable<string> allowedAggregations) {
                supportedAggregations = supportedAggregations.Where(x => allowedAggregations.Contains(x.Title));
            }
            aggregationDropDown.Populate();
            aggregationDropDown.Items = supportedAggregations.Select(x => new ComboItem(x.Title, x.Name)).ToList();
            // Only history types whose Title is in the "PARAMETER2" list are offered. If no
            // aggregation matches the parameters, the first allowed item is selected, and an empty
            // list makes First() throw. The incoming request must already carry an Aggregation.
            aggregationDropDown.SelectedItem = aggregationDropDown.Items.FirstOrDefault(it => (string)it.Value == historyParameters.Aggregation.Name) ?? aggregationDropDown.Items.First();
            // toDate
            toDatePicker.Populate();
            // An unset ToTime (default DateTime) means "now". Either way the UTC value is
            // converted to the selected time zone for display.
            toDatePicker.SelectedDate = (historyParameters.ToTime == new DateTime()
                    ? Core.Instance.TimeUtils.DateTimeUtcNow
                    : historyParameters.ToTime)
                .ToSelectedTimeZone();
            // fromDate
            fromDatePicker.Populate();
            // When FromTime is unset, it is taken from the To picker value, which is already in
            // the selected zone, so it is not converted again. For example, a To of 10:30 gives a
            // From of 10:30 on the previous day.
            fromDatePicker.SelectedDate = (historyParameters.FromTime == new DateTime()
                ? toDatePicker.SelectedDate.Value.AddDays(-1)
                : historyParameters.FromTime.ToSelectedTimeZone());
            okButton.Populate();
            cancelButton.Populate();
            // This applies the "enabledSymbolSelection" option, which defaults to true, so the
            // caller can lock the symbol while still having it shown.
            symbolLookup.Enabled = enabledSymbolSelection;
        }

        public override void Localize()
        {
            base.Localize();
            symbolLookup.Label = loc._("Symbol");
            Window.Browser.UpdateHtml("aggregation:label", HtmlAction.InnerText, loc._("History agregation"));
            fromDatePicker.Label = loc._("From");
            toDatePicker.Label = loc._("To");
            okButton.Text = loc._("OK");
            cancelButton.Text = loc._("Cancel");
            UpdateTitle();
        }

        /// <summary>
        /// Each controller is unhooked from its handler before it is disposed, and base.Dispose
        /// runs last, after the window's controllers are released.
        /// </summary>
        public override void Dispose()
        {
            symbolLookup.ValueChanged -= SymbolLookup_ValueChanged;
            symbolLookup.Dispose();
            aggregationDropDown.ValueChanged -= AggregationDropDown_ValueChanged;
            aggregationDropDown.Dispose();
            settingsContainer.ValueChanged -= SettingsContainer_ValueChanged;
            settingsContainer.Dispose();
            fromDatePicker.ValueChanged -= FromDatePicker_ValueChanged;
            fromDatePicker.Dispose();
            toDatePicker.ValueChanged -= ToDatePicker_ValueChanged;
            toDatePicker.Dispose();
            okButton.Click -= OkButton_Click;
            okButton.Dispose();
            cancelButton.Click -= CancelButton_Click;
            cancelButton.Dispose();
            base.Dispose();
        }

        private void SymbolLookup_ValueChanged(ViewController viewController)
        {
            historyParameters.Symbol = symbolLookup.SelectedSymbol;
        }

        /// <summary>
        /// This replaces the aggregation's whole settings list with a single-element list holding
        /// only the setting that changed. It does nothing when there is no request or aggregation
        /// yet, or when the sender is not a setting item.
        /// </summary>
        private void SettingsContainer_ValueChanged(ViewController viewController)
        {
            if (historyParameters == null) {
                return;
            }
            if (historyParameters.Aggregation == null) {
                return;
            }
            if (!(viewController is SettingItemViewController settingItemViewController)) {
                return;
            }
            historyParameters.Aggregation.Settings = new List<SettingItem> { settingItemViewController.SettingItem };
        }

        /// <summary>
        /// The picker shows selected-zone time, but the request stores UTC trimmed to the minute.
        /// For example, 14:37:52.500 is stored as the UTC equivalent of 14:37:00.
        /// </summary>
        private void FromDatePicker_ValueChanged(ViewController viewController)
        {
            historyParameters.FromTime = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(TrimSeconds(fromDatePicker.SelectedDate.Value));
        }

        private void ToDatePicker_ValueChanged(ViewController viewController)
        {
            historyParameters.ToTime = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(TrimSeconds(toDatePicker.SelectedDate.Value));
        }

        /// <summary>
        /// Any exception from validation keeps the dialog open and shows its message, passed
        /// through localization as a key. Only a request that passes validation reaches the
        /// callback.
        /// </summary>
        private void OkButton_Click(object sender, EventArgs e)
        {

            try {
                ValidateHistoryRequestParameters();
            } catch (Exception ex) {
                Application.Instance.Notifications.ShowMessageBox(new MessageBoxParameters() {
                    Buttons = MessageBoxButton.OK,
                    Message = loc._(ex.Message)
                }, ID);
                return;
            }
            callback?.Invoke(historyParameters);
            Window.Close();
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            Window.Close();
        }

        /// <summary>
        /// This looks up the aggregation by the Name stored in the selected combo item, replaces
        /// the request's aggregation, and shows that aggregation's settings in the container.
        /// </summary>
        private void AggregationDropDown_ValueChanged(ViewController viewController)
        {
            if (historyParameters == null)
            {
                return;
            }
            string selectedItemValue = aggregationDropDown.SelectedItem.Value as string;
            HistoryAggregation historyAggregation = Core.Instance.HistoryAggregations[selectedItemValue];
            historyParameters.Aggregation = historyAggregation;
            settingsContainer.Settings = historyParameters.Aggregation.Settings;
        }

        /// <summary>
        /// The checks run in a fixed order and the first failure wins, so a missing symbol is
        /// reported before any rule or date problem. Equal From and To times are rejected as well.
        /// </summary>
        private void ValidateHistoryRequestParameters()
        {
            if (historyParameters.Symbol == null) {
                throw new Exception("No symbol selected");
            }
            if (historyParameters.Symbol.State == BusinessObjectState.Fake) {
                throw new Exception("Fake symbol selected");
            }
            // The platform rules manager decides per symbol whether its data may be exported, and
            // any status other than OK blocks the request.
            if (Core.Instance.RulesManager.IsAllowed("Allow export", historyParameters.Symbol).Status != TradingOperationStatus.OK) {
                throw new Exception("Data from current connection can not be exported");
            }
            if (historyParameters.FromTime >= historyParameters.ToTime) {
                throw new Exception("'From' date should be less than 'To' date");
            }
            customValidation?.Invoke(historyParameters);
        }

        /// <summary>
        /// This rebuilds the value from its fields up to the minute, dropping seconds and
        /// fractions. The result has DateTimeKind.Unspecified, which the time zone conversion in
        /// the date handlers receives.
        /// </summary>
        private static DateTime TrimSeconds(DateTime dateTime)
        {
            return new DateTime(dateTime.Year, dateTime.Month, dateTime.Day, dateTime.Hour, dateTime.Minute, 0);
        }

    }
}
