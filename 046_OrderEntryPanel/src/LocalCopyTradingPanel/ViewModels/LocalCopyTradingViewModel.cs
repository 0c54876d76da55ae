/*
 * Keeps a bindable copy of the copy trading manager's bots and routes table commands that add,
 * toggle, edit, delete and select them. It also shows the selected bot's log history for a chosen
 * date range. Selecting a bot moves the NewLog subscription to it and reloads its logs through
 * PopulateLogs, and live events are then appended to the same list. The bot's ClearLogsDateTime
 * acts as a lower bound on later loads until a new range is chosen. Dispose drops the manager and
 * bot subscriptions, and the bot screens opened here report back through callbacks that call the
 * manager.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Windows.Input;
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins;
using System.Collections.Specialized;

using LocalCopyTradingPanel.ViewModels;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;
using static TradingPlatform.BusinessLayer.loc;

namespace LocalCopyTradingPanel.ViewModels
{
    public class LocalCopyTradingViewModel : BindableEntity, ICustomizable, IDisposable
    {
        #region Properties

        #region View

        /// <summary>
        /// Round-trips through Settings under the same key as its binding name; SetValue raises the
        /// change notification the view listens to.
        /// </summary>
        [Bindable("showToolbar")]
        public bool ShowToolbar
        {
            get => this.showToolbar;
            set => this.SetValue(ref showToolbar, value);
        }
        private bool showToolbar;

        [Bindable("showLogs")]
        public bool ShowLogs
        {
            get => this.showLogs;
            set => this.SetValue(ref showLogs, value);
        }
        private bool showLogs;

        #endregion


        #region Actions
        /// <summary>
        /// Bound as "items"; a separate collection seeded from the manager in the constructor and
        /// kept in step by InstanceOnCollectionChanged, with the given comparer deciding whether an
        /// assigned collection counts as a change.
        /// </summary>
        [Bindable("items")]
        private ObservableCollection<LocalCopyTradingBot> Bots
        {
            get => this.bots;
            set => this.SetValue(ref bots, value, LocalCopyTradingPanel.ItemsEqualityComparer);
        }
        private ObservableCollection<LocalCopyTradingBot> bots;
        /// <summary>
        /// PopulateLogs replaces this collection with a new instance on every load, while
        /// BotOnNewLog and OnClearLogs change the current instance in place.
        /// </summary>
        [Bindable("logs")]
        private ObservableCollection<LocalCopyTradingLoggerEvent> Logs
        {
            get => this.logs;
            set => this.SetValue(ref logs, value);
        }
        private ObservableCollection<LocalCopyTradingLoggerEvent> logs;

        [Bindable("logsRange")]
        private DateTimeRange LogsRange
        {
            get => this.logsRange;
            set
            {
                // SetValue returns false for an unchanged value, so picking the same range again
                // neither resets the clear marker nor reloads.
                if (!this.SetValue(ref logsRange, value))
                    return;

                // Choosing any new range drops the clear marker, so the whole range is visible
                // again.
                if (this.SelectedBot != null)
                    this.SelectedBot.ClearLogsDateTime = null;
                // A custom range is not loaded here; it waits for LoadLogsCustomRangeCommand,
                // because its dates are picked separately.
                if (LogsRange.RangeType == DateTimeRangeType.Custom)
                    return;

               this.PopulateLogs();
            }
        }
        private DateTimeRange logsRange;        
        /// <summary>
        /// Maps the labels offered to the user to their ranges; the setter of LogsRange receives
        /// one of these values.
        /// </summary>
        [Bindable("allowedLogsRanges")]
        private IDictionary<string, DateTimeRange> AllowedLogsRanges
        {
            get => this.allowedLogsRanges;
            set => this.SetValue(ref allowedLogsRanges, value);
        }
        private IDictionary<string, DateTimeRange> allowedLogsRanges;

        /// <summary>
        /// Written by the date picker callback in OnSetCustomFrom; setting it does not reload logs,
        /// and PopulateLogs reads it directly instead of the Custom range's own dates.
        /// </summary>
        [Bindable("from")]
        private DateTime CustomLogsFrom
        {
            get => this.customLogsFrom;
            set => this.SetValue(ref customLogsFrom, value);
        }
        private DateTime customLogsFrom;

        [Bindable("to")]
        private DateTime CustomLogsTo
        {
            get => this.customLogsTo;
            set => this.SetValue(ref customLogsTo, value);
        }
        private DateTime customLogsTo;
        /// <summary>
        /// Each command is bound by name in the view and wired to its handler in the constructor.
        /// </summary>
        [Bindable("addCommand")]
        private ICommand AddBotCommand { get; }

        [Bindable("isActiveCommand")]
        private ICommand SetActiveCommand { get; }

        [Bindable("editCommand")]
        private ICommand EditBotCommand { get; }

        [Bindable("deleteCommand")]
        private ICommand DeleteBotCommand { get; }

        [Bindable("selectCommand")]
        private ICommand SelectBotCommand { get; }

        [Bindable("openOeCommand")]
        private ICommand OpenOeCommand { get; }

        [Bindable("setCustomFromCommand")]
        private ICommand SetCustomFromCommand { get; }

        [Bindable("setCustomToCommand")]
        private ICommand SetCustomToCommand { get; }

        [Bindable("loadLogsCustomRangeCommand")]
        private ICommand LoadLogsCustomRangeCommand { get; }

        [Bindable("clearLogsCommand")]
        private ICommand ClearLogsCommand { get; }

        #endregion


        /// <summary>
        /// The getter builds fresh items from the current values; the setter reads them back by
        /// name and keeps the current value when a key is absent.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemBoolean("showToolbar", this.ShowToolbar, 100)
                    {
                        Text = _("Show toolbar"),
                    },
                    new SettingItemBoolean("showLogs", this.ShowLogs, 110)
                    {
                        Text = _("Show logs"),
                    },
                };
            }
            set
            {
                this.ShowToolbar = value.GetValueOrDefault(this.ShowToolbar, "showToolbar");
                this.ShowLogs = value.GetValueOrDefault(this.ShowLogs, "showLogs");
            }
        }

        /// <summary>
        /// Static, so one accepted disclaimer applies to every instance of this view model in the
        /// process; in this class it is set only when the user answers Yes.
        /// </summary>
        internal static bool IsAgreementsApplied
        {
            get;
            set;
        } = false;

        private LocalCopyTradingBot SelectedBot
        {
            get => this.selectedBot;
            set
            {
                // Unsubscribing the previous bot before switching keeps its events out of the new
                // bot's list.
                var oldBot = SelectedBot;
                if (this.selectedBot == value)
                    return;

                if (oldBot != null)
                    oldBot.NewLog -= this.BotOnNewLog;
                this.selectedBot = value;
                // Reloads for the new bot, or sets an empty list when the selection is cleared to
                // null.
                this.PopulateLogs();
                if (SelectedBot != null)
                    SelectedBot.NewLog += this.BotOnNewLog;
            }
        }
        private LocalCopyTradingBot selectedBot;

        /// <summary>
        /// Serializes the appends made by BotOnNewLog.
        /// </summary>
        private readonly object logsLocker;
        #endregion

        #region Constructor

        public LocalCopyTradingViewModel()
        {
            this.AddBotCommand = new BindingCommand(this.OnAddBot);
            this.SetActiveCommand = new BindingCommand(this.OnSetActive);
            this.EditBotCommand = new BindingCommand(this.OnEditBot);
            this.DeleteBotCommand = new BindingCommand(this.OnDeleteBot);
            this.SelectBotCommand = new BindingCommand(this.OnSelectBot);
            this.OpenOeCommand = new BindingCommand(this.OnOpenOe);
            this.SetCustomFromCommand = new BindingCommand(this.OnSetCustomFrom);
            this.SetCustomToCommand = new BindingCommand(this.OnSetCustomTo);
            this.LoadLogsCustomRangeCommand = new BindingCommand(this.OnLoadLogsCustomRange);
            this.ClearLogsCommand = new BindingCommand(this.OnClearLogs);

            // The bots are copied first and the subscription follows, so later manager changes are
            // applied to this copy.
            this.Bots = new ObservableCollection<LocalCopyTradingBot>(LocalCopyTradingManager.Instance);

            LocalCopyTradingManager.Instance.CollectionChanged += this.InstanceOnCollectionChanged;

            // The custom range defaults to the seven days ending at the current UTC time.
            this.CustomLogsTo = Core.Instance.TimeUtils.DateTimeUtcNow;
            this.CustomLogsFrom = CustomLogsTo.AddDays(-7);
            this.AllowedLogsRanges = new Dictionary<string, DateTimeRange>
            {
                ["Today"] = new DateTimeRange(Period.DAY1, DateTimeRangeType.Relative),
                ["Yesterday"] = new DateTimeRange(Period.DAY1, Period.DAY1, DateTimeRangeType.Relative),
                ["Last 7 Days"] = new DateTimeRange(Period.WEEK1, DateTimeRangeType.Absolute),
                ["This Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.Relative),
                ["Last Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.Absolute),
                ["Custom"] = new DateTimeRange(this.CustomLogsFrom, this.CustomLogsTo)
            };
            // Starts on the first enumerated range; no bot is selected yet, so the setter's
            // PopulateLogs call only assigns an empty list.
            this.LogsRange = this.AllowedLogsRanges.First().Value;

            this.logsLocker = new object();
        }
        #endregion

        #region Methods

        /// <summary>
        /// Must be called when the panel closes, or the manager and the selected bot keep this
        /// instance alive through their event handlers.
        /// </summary>
        public void Dispose()
        {
            LocalCopyTradingManager.Instance.CollectionChanged -= this.InstanceOnCollectionChanged;
            if (this.selectedBot != null)
                this.selectedBot.NewLog -= this.BotOnNewLog;
        }

        private void InstanceOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Replace notifications are skipped, so the bot already held in Bots stays.
            if (e.Action == NotifyCollectionChangedAction.Replace)
                return;

            // Old items are removed first, then new items are appended at the end whatever their
            // index; a Move therefore puts the bot last, and a Reset, which carries no item lists,
            // changes nothing.
            if (e.OldItems != null)
                foreach (LocalCopyTradingBot bot in e.OldItems)
                    this.Bots.Remove(bot);

            if (e.NewItems != null)
                foreach (LocalCopyTradingBot bot in e.NewItems)
                    this.Bots.Add(bot);
        }

        private void PopulateLogs()
        {
            // For Custom the user-picked dates are used, because the range stored in
            // AllowedLogsRanges keeps its construction-time dates.
            if (this.LogsRange.RangeType == DateTimeRangeType.Custom)
            {
                this.PopulateLogs(this.CustomLogsFrom, this.CustomLogsTo);
                return;
            }

            this.PopulateLogs(this.LogsRange.From, this.LogsRange.To);
        }

        /// <summary>
        /// Loads the selected bot's history between the two dates into a new Logs collection.
        /// </summary>
        private void PopulateLogs(DateTime from, DateTime to)
        {
            if (this.SelectedBot == null)
            {
                this.Logs = new ObservableCollection<LocalCopyTradingLoggerEvent>();
                return;
            }

            // A clear marker overrides the start date; with Last 7 Days chosen and logs cleared at
            // noon today, only events from noon onward load.
            if (this.SelectedBot.ClearLogsDateTime.HasValue)
                from = this.SelectedBot.ClearLogsDateTime.Value;

            var log = this.SelectedBot?.LoadLogsHistory(from, to);
            // A null history becomes an empty list, so Logs is never null after a load.
            this.Logs = new ObservableCollection<LocalCopyTradingLoggerEvent>(log ?? Enumerable.Empty<LocalCopyTradingLoggerEvent>());
        }
        #endregion

        #region Handlers
        private void OnAddBot(object obj)
        {
            // The disclaimer appears until accepted; answering No or Cancel leaves the flag false,
            // so the next click shows it again.
            if (!IsAgreementsApplied)
            {
                string appName = Application.Instance.BrandingInformation.ApplicationName;
                string appLink = string.Empty;
                                 appName = "Mitano";
                                 appLink = "<br><br>To get more information about copy trading feature you can visit our <a href='https://help.example/trading-panels/copy-trading' target='blank'>knowledge base</a>.";
                var messageBoxParameters = new MessageBoxParameters
                {
                    Message =
                    $"Please note the following disclaimer of liability: {appName} cannot be held responsible for any malfunctions, delays, " +
                    $"or failures to execute trades, offset positions, or enter initial trades that may occur while using this feature. The user is " +
                    $"solely responsible for verifying all positions across their related accounts and promptly reporting any discrepancies, " +
                    $"missing trades, or positions requiring offsetting to {appName}. <br><br>" +
                    $"By using this feature, the user acknowledges and accepts that {appName} does not guarantee the accuracy, " +
                    $"completeness, timeliness, or correct sequencing of the information or trades provided. The user agrees to indemnify and " +
                    $"hold {appName} harmless from any claims, damages, losses, or expenses arising from or in connection with using " +
                    $"this feature. <br><br>" +
                    $"We strongly recommend that users regularly monitor their accounts and positions to ensure accuracy and take " +
                    $"necessary actions to manage their trading activities. {appName} reserves the right to make changes or updates to " +
                    $"this feature without prior notice.{appLink}",

                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = false,
                    NotShowNextTime = false,
                    Callback = result =>
                    {
                        // Any result other than No or Cancel counts as acceptance here.
                        if (result is MessageBoxResult.No or MessageBoxResult.Cancel)
                            return;

                        IsAgreementsApplied = true;
                        ShowNewBotWindow();
                    }
                };

                Application.Instance.Notifications.ShowMessageBox(messageBoxParameters, "usingCopyTraderConfirmation");
            }
            else
            {
                ShowNewBotWindow();
            }
        }

        /// <summary>
        /// Opens the bot editor for a new, inactive bot; it is added to the manager only when the
        /// editor invokes the callback.
        /// </summary>
        internal static void ShowNewBotWindow()
        {
            // The warning only informs and does not stop the editor from opening.
            if (Core.Instance.TradingProtection.Enabled)
            {
                Application.Instance.Notifications.ShowMessage("Trading protection system is active. Some orders can be rejected related to your settings. Please, check your settings (General settings -> Trading protection -> Orders limitation");
            }

            var plugin = new ApplicationCommandOpenPlugin
            {
                Name = "LocalCopyTradingBotScreen",
                Parameters = new PluginParameters("TITLE", _("New copy trading bot"))
                .Add("PARAMETER", new LocalCopyTradingBot() { IsActive = false, Name = "New bot" })
                .Add("CALLBACK", new System.Action<LocalCopyTradingBot>(b => LocalCopyTradingManager.Instance.Add(b)))
            };

            Application.Instance.SendCommand(plugin);
        }

        private void OnSetActive(object obj)
        {
            // Acts only on table command parameters whose argument is a bot; anything else is
            // ignored.
            if (obj is not TableCommandParameters parameters || parameters.Arg is not LocalCopyTradingBot bot)
                return;

            try
            {
                // Flips the flag on the bot instance itself and then hands the same instance to
                // the manager.
                bot.IsActive = !bot.IsActive;
                LocalCopyTradingManager.Instance.Edit(bot);
            }
            catch (Exception ex)
            {
                Application.Instance.Notifications.ShowError(ex.Message, null);
            }
        }

        /// <summary>
        /// Opens the bot editor on the existing instance, with a callback that saves changes
        /// through the manager.
        /// </summary>
        private void OnEditBot(object obj)
        {
            if (obj is not TableCommandParameters parameters || parameters.Arg is not LocalCopyTradingBot bot)
                return;

            var parameter = this.GetEditParameters(bot);
            var plugin = new ApplicationCommandOpenPlugin
            {
                Name = "LocalCopyTradingBotScreen",
                Parameters = parameter
            };

            Application.Instance.SendCommand(plugin);
        }

        private void OnDeleteBot(object obj)
        {
            if (obj is not TableCommandParameters parameters || parameters.Arg is not LocalCopyTradingBot bot)
                return;

            // Removal runs only on Yes; the bot then leaves Bots through
            // InstanceOnCollectionChanged.
            Application.Instance.Notifications.ShowConfirmation($"{_("Are you sure you want to delete")} '{bot.Name}' {_("bot")}?", r =>
            {
                if (r != MessageBoxResult.Yes)
                    return;

                LocalCopyTradingManager.Instance.Remove(bot);
            });
        }

        /// <summary>
        /// Takes the bot itself instead of table parameters; any other argument becomes null and
        /// clears the selection and its logs.
        /// </summary>
        private void OnSelectBot(object obj)
        {
            this.SelectedBot = obj as LocalCopyTradingBot;
        }

        private void OnOpenOe(object obj)
        {
            // Only log rows whose event carries place order request parameters open the order
            // entry panel; other rows are ignored.
            if (obj is not TableCommandParameters parameters || parameters.Row?.item is not LocalCopyTradingLogTableItem ||
                parameters.Row.item.DataObject is not LocalCopyTradingLoggerEvent loggerEvent ||
                loggerEvent.OrderRequestParameters is not PlaceOrderRequestParameters request)
                return;

            // Passes the request to the single order entry panel so it opens prefilled with that
            // order.
            var pluginParameters = new PluginParameters("OrderRequestParameters", request);
            var plugin = new ApplicationCommandOpenPlugin
            {
                Name = "SingleOrderEntryPanel",
                Parameters = pluginParameters
            };

            Application.Instance.SendCommand(plugin);
        }

        /// <summary>
        /// The point gives the popup's position; the picked date is stored but not loaded until
        /// LoadLogsCustomRangeCommand runs.
        /// </summary>
        private void OnSetCustomFrom(object obj)
        {
            if (obj is not Point point)
                return;

            var plugin = new ApplicationCommandOpenPlugin()
            {
                Name = "DatePickerPopupPlugin",
                Parameters = new PluginParameters()
                .Add("POSITION", point)
                .Add("UPDATE_ACTION", new System.Action<DateTime>(dt => this.CustomLogsFrom = dt))
                .Add("PARAMETER", this.CustomLogsFrom)
            };

            Application.Instance.SendCommand(plugin);
        }

        /// <summary>
        /// Same as OnSetCustomFrom, but for the end date of the custom range.
        /// </summary>
        private void OnSetCustomTo(object obj)
        {
            if (obj is not Point point)
                return;

            var plugin = new ApplicationCommandOpenPlugin()
            {
                Name = "DatePickerPopupPlugin",
                Parameters = new PluginParameters()
                .Add("POSITION", point)
                .Add("UPDATE_ACTION", new System.Action<DateTime>(dt => this.CustomLogsTo = dt))
                .Add("PARAMETER", this.CustomLogsTo)
            };

            Application.Instance.SendCommand(plugin);
        }

        private void OnLoadLogsCustomRange(object obj)
        {
            // Reloads using the current range, which for Custom means the picked From and To
            // dates.
            this.PopulateLogs();
        }

        /// <summary>
        /// Empties the visible list and, when a bot is selected, records now as its clear marker so
        /// later loads start from this moment until another range is chosen.
        /// </summary>
        private void OnClearLogs(object obj)
        {
            this.Logs.Clear();
            if (this.SelectedBot != null)
                this.SelectedBot.ClearLogsDateTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        }

        /// <summary>
        /// Appends every event from the selected bot, whether or not its time falls within the
        /// chosen range.
        /// </summary>
        private void BotOnNewLog(object sender, LocalCopyTradingEventArgs e)
        {
            if (e.LoggerEvent == null)
                return;

            lock (this.logsLocker)
            {
                this.Logs.Add(e.LoggerEvent);
            }
        }

        internal PluginParameters GetEditParameters(object args)
        {
            // An argument that is not a bot yields empty parameters.
            if (args is not LocalCopyTradingBot bot)
                return new PluginParameters();

            // The title becomes the localized word for Edit followed by the bot name in quotes,
            // and the editor receives the bot instance itself.
            var parameters = new PluginParameters()
                .Add("TITLE", _("Edit") + " '" + bot.Name + "'")
                .Add("PARAMETER", bot);
            parameters.Add("CALLBACK", new Action<LocalCopyTradingBot>(b => { LocalCopyTradingManager.Instance.Edit(b); }));

            return parameters;
        }
        #endregion
    }
}
