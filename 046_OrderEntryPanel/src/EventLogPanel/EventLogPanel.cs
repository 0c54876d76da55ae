/*
 * Shows application log events in a filterable, range-limited table. Initialize builds the context
 * menu, a toolbar with an event-type filter and a date-range button, and then subscribes to new
 * log events. Live events and history replay both pass through Logger_OnNewLog, which checks the
 * allowedEventType cache. CacheAllowedEventTypes rebuilds that cache from the filter check boxes.
 * Populate, a range pick and a filter change each call PopulateTable, which cancels any earlier
 * load and refills the table on a background task. The Settings property saves and restores the
 * rows limit, the filter checks and the range.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace EventLogPanel
{
    public class EventLogPanel : TablePlugin
    {
        /// <summary>
        /// This is the default row cap. The user can change it through the RowsLimit setting, which
        /// has a minimum of 10. PopulateTable treats a limit of 0 as unlimited.
        /// </summary>
        private const int TABLE_ROW_LIMIT = 10000;

        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererButtonItem rangeButton;
        private NativeMenuItem clearTableMI;
        private NativeMenuItem copyTableMI;
        private ToolbarFilterButtonItem eventTypeController;

        /// <summary>
        /// Maps each logging level to whether it is shown. Logger_OnNewLog reads it with the
        /// indexer, so it needs an entry for every level that arrives. CacheAllowedEventTypes fills
        /// in entries for nine levels.
        /// </summary>
        private readonly Dictionary<LoggingLevel, bool> allowedEventType;
        private DateTimeRange range;
        /// <summary>
        /// Belongs to the current background table load. Each PopulateTable call cancels and
        /// replaces it, and Dispose cancels it.
        /// </summary>
        private CancellationTokenSource populateTableCancelationTokenSource;
        /// <summary>
        /// Holds the current time format for the Time column and raises TimeFormatChanged when that
        /// format changes.
        /// </summary>
        private TimeAdditionalColumnSettings timeAdditionalColumnSettings;

        //Do not delete this function
        public static PluginInfo GetInfo()
        {
            // The window parameters are copied from the Panel preset and then adjusted before
            // being returned in the plugin info.
            var windowParameters = NativeWindowParameters.Panel;
            windowParameters.AllowDrop = true;
            windowParameters.BrowserUsageType = BrowserUsageType.ChromiumWithLibWebView;
            return new PluginInfo
            {
                Name = "EventLogPanel",
                Title = loc.key("Event log"),
                Group = PluginGroup.Information,
                ShortName = "EvL",
                SortIndex = 30,
                HelpURL = "https://help.vendor.example/informational-panels/event-log",
                WindowParameters = windowParameters,
                CustomProperties = new Dictionary<string, object> { { "ALLOW_MANUAL_CREATION", true } },
            };
        }

        protected override ToolBarRenderer TopToolBar => toolBarRenderer;

        /// <summary>
        /// This is a blank template item. It supplies the column definitions that the base table
        /// plugin builds its columns from.
        /// </summary>
        protected override TableItem AssociatedTableItem => new EventLogItem();

        public EventLogPanel()
        {
            allowedEventType = new Dictionary<LoggingLevel, bool>();
        }

        public override Size DefaultSize => new Size(UnitSize.Width * 3, UnitSize.Height);

        public override void Initialize()
        {
            base.Initialize();
            timeAdditionalColumnSettings = new TimeAdditionalColumnSettings();
            timeAdditionalColumnSettings.TimeFormatChanged += TimeFormatChanged;

            // The default range is the first value that AllowedRanges enumerates. Settings
            // restored later can replace it.
            range = AllowedRanges().Values.First();

            this.AlertsAllowed = true;

            this.AllowDataExport = true;

            clearTableMI = new NativeMenuItem
            {
                Action = item =>
                    {
                        this.table.ClearAll();
                    },
                Text = loc._("Clear table"),
            };

            copyTableMI = new NativeMenuItem
            {
                Action = item =>
                    {
                        this.table.CopyAction();
                    },
                Text = loc._("Copy")
            };

            this.table.ContextMenuItems.Add(copyTableMI);
            this.table.ContextMenuItems.Add(clearTableMI);
            // New rows beyond this limit are dropped by the table, and PopulateTable also uses the
            // value to trim the history it replays.
            this.table.RowsLimit = TABLE_ROW_LIMIT;

            // This index must match the Time column's position in EventLogItem, or the format
            // settings would attach to the wrong column.
            this.table.columns[EventLogItem.TIME_COLUMN_INDEX].AdditionalSettings = this.timeAdditionalColumnSettings;

            this.table.UseSticking = true;

            this.toolBarRenderer = new ToolBarRenderer(Window);
            this.toolBarRenderer.AddItem(this.eventTypeController = new ToolbarFilterButtonItem(this)
            {
                Padding = 5
            });

            this.toolBarRenderer.AddItem(new ToolBarRendererSeparatorItem() { Size = 20, StartCoord = 5, Padding = 5 });
            this.toolBarRenderer.AddItem(this.rangeButton = new ToolBarRendererButtonItem
            {
                ContentType = ToolBarRendererButtonItemContentType.IconText,
                Text = "Select range",
                TextCorrectionY = -2,
                Height = 20,
                Padding = 5
            });
            this.rangeButton.OnMouseClick += this.RangeButton_Click;

            // The filter offers five levels, and only Trading starts checked. Each item's Tag
            // holds its LoggingLevel, which GetFilterItem looks up.
            this.eventTypeController.filterMenu.Items = new List<TableStringFilterMenuItem>
            {
                new TableStringFilterMenuItem()
                {
                    Key = LoggingLevel.Exception.GetDescription(),
                    Tag = LoggingLevel.Exception
                },
                new TableStringFilterMenuItem()
                {
                    Key = LoggingLevel.System.ToString(),
                    Tag = LoggingLevel.System
                },
                new TableStringFilterMenuItem()
                {
                    Key = LoggingLevel.Trading.ToString(),
                    Tag = LoggingLevel.Trading,
                    IsChecked = true,
                },
                new TableStringFilterMenuItem()
                {
                    Key = LoggingLevel.LoadingHistory.GetDescription(),
                    Tag = LoggingLevel.LoadingHistory,
                },
                new TableStringFilterMenuItem()
                {
                    Key = LoggingLevel.DataLatency.GetDescription(),
                    Tag = LoggingLevel.DataLatency,
                },
            };

            this.eventTypeController.AplyFiltration += this.EventTypeController_AplyFiltration;

            // The cache must be built after the filter items exist, because it reads their check
            // state. It must also be built before subscribing to NewLog, because the handler
            // indexes the dictionary.
            CacheAllowedEventTypes();
            Core.Instance.Loggers.NewLog += this.Logger_OnNewLog;
        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            // The filter status is refreshed first, in case restored settings changed the check
            // boxes. The table is then reloaded for the current range.
            this.eventTypeController.UpdateFilterStatus();

            this.PopulateTable();

            this.UpdateRangeButtonText();
        }

        public override void Localize()
        {
            base.Localize();
            // The controller stays null until Initialize creates it, so Localize may run before it
            // exists.
            this.eventTypeController?.UpdateFilterStatus();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                // Only RowsLimit is shown to the user. The hidden items that follow persist the
                // state of the filter and the range picker.
                settings.Add(new SettingItemInteger("RowsLimit", this.table.RowsLimit, 0)
                {
                    Text =  loc._("Rows limit"),
                    SortIndex = 11,
                    Minimum = 10,
                });
                settings.Add(new SettingItemBoolean("IsEventTradeSelected", this.GetFilterItem(LoggingLevel.Trading).IsChecked, 0)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemBoolean("IsEventExceptionSelected", this.GetFilterItem(LoggingLevel.Exception).IsChecked, 0)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemBoolean("IsEventSystemSelected", this.GetFilterItem(LoggingLevel.System).IsChecked, 0)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemBoolean("IsEventLoadingHistorySelected", this.GetFilterItem(LoggingLevel.LoadingHistory).IsChecked, 0)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemBoolean("IsEventDataLatencySelected", this.GetFilterItem(LoggingLevel.DataLatency).IsChecked, 0)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });
                settings.Add(new SettingItemRangeSelector("Range", this.range, 0)
                {
                    VisibilityMode = VisibilityMode.Hidden
                });

                return settings;
            }
            // Each key is applied only if it is present, so older or partial settings keep their
            // current values. A Range value that is not a DateTimeRange is ignored. The table is
            // not reloaded here: the restored filters and range take effect at the next
            // PopulateTable.
            set
            {
                SettingsHolder settingsHolder = new SettingsHolder(value);
                base.Settings = value;
                if (settingsHolder.ContainsKey("IsEventTradeSelected"))
                {
                    this.GetFilterItem(LoggingLevel.Trading).IsChecked = (bool)settingsHolder["IsEventTradeSelected"].Value;
                }
                if (settingsHolder.ContainsKey("IsEventExceptionSelected"))
                {
                    this.GetFilterItem(LoggingLevel.Exception).IsChecked = (bool)settingsHolder["IsEventExceptionSelected"].Value;
                }
                if (settingsHolder.ContainsKey("IsEventSystemSelected"))
                {
                    this.GetFilterItem(LoggingLevel.System).IsChecked = (bool)settingsHolder["IsEventSystemSelected"].Value;
                }
                if (settingsHolder.ContainsKey("IsEventLoadingHistorySelected"))
                {
                    this.GetFilterItem(LoggingLevel.LoadingHistory).IsChecked = (bool)settingsHolder["IsEventLoadingHistorySelected"].Value;
                }
                if (settingsHolder.ContainsKey("IsEventDataLatencySelected"))
                {
                    this.GetFilterItem(LoggingLevel.DataLatency).IsChecked = (bool)settingsHolder["IsEventDataLatencySelected"].Value;
                }
                if (settingsHolder.ContainsKey("RowsLimit"))
                {
                    this.table.RowsLimit = (int)settingsHolder["RowsLimit"].Value;
                }
                if (settingsHolder.TryGetValue("Range", out SettingItem settingItem))
                {
                    DateTimeRange dataTimeRange = settingItem.Value as DateTimeRange;
                    if (dataTimeRange != null)
                    {
                        this.range = dataTimeRange;
                    }
                }

                // The cache is rebuilt after the check boxes are restored, so that live events
                // follow the restored filter.
                this.CacheAllowedEventTypes();
            }
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            if (this.table != null)
                this.table.Layout.Margin = NonClientMargin.AddTop(ShowToolBar ? 30 : 0);

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Margin = NonClientMargin;
                this.toolBarRenderer.Layout.Height = 30;
                this.toolBarRenderer.Padding = new NativeThickness(5, 5, 5, 5);
            }
        }

        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            // "Clear table" is enabled only when the table has rows.
            this.clearTableMI.Enabled = this.table.RowsArray.Count > 0;

            base.ShowContextMenu(contextMenu);
        }

        public override void Dispose()
        {
            if (populateTableCancelationTokenSource != null)
            {
                populateTableCancelationTokenSource.Cancel();
                populateTableCancelationTokenSource.Dispose();
            }

            // Unsubscribing from NewLog stops the logger from calling into a disposed panel.
            Core.Instance.Loggers.NewLog -= this.Logger_OnNewLog;

            if (timeAdditionalColumnSettings != null)
            {
                timeAdditionalColumnSettings.TimeFormatChanged -= TimeFormatChanged;
            }

            toolBarRenderer.Dispose();
            base.Dispose();
        }

        public override void UpdateSettings()
        {
            base.UpdateSettings();

            this.UpdateRangeButtonText();

            // All rows are redrawn, so that settings such as time zone or date format apply to
            // rows already in the table.
            this.table?.UpdateAllItems(false);
        }
        
        public override ConnectionDependency GetConnectionStateDependency()
        {
            // The event log does not depend on any connection state.
            return ConnectionDependency.NoDependency;
        }

        /// <summary>
        /// Each row holds its own copy of the time format, so every existing row is updated before
        /// the redraw. New rows pick up the current format in Logger_OnNewLog.
        /// </summary>
        private void TimeFormatChanged()
        {
            foreach (var row in table.RowsArray)
            {
                if (row.item is EventLogItem item)
                {
                    item.TimeFormat = timeAdditionalColumnSettings.CurrentTimeFormat;
                }
            }

            this.table?.UpdateAllItems(false);
        }

        /// <summary>
        /// This handler is used both for live log events and for history replay in PopulateTable.
        /// Events whose level is switched off in the cache are dropped.
        /// </summary>
        private void Logger_OnNewLog(ApplicationLoggerEvent e)
        {
            //No Suspend, can be out of the main thread
            if (this.allowedEventType[e.Type])
            {
                table.AddItem(new EventLogItem(e, timeAdditionalColumnSettings.CurrentTimeFormat));
            }
        }

        private void RangeButton_Click(ToolBarRendererBaseItem item)
        {
            // The date picker opens at the button's screen position, offset by -8 on the x-axis
            // and +9 on the y-axis.
            var p = this.rangeButton.parentToolbar.PointToScreen(this.rangeButton.ClientRectangle.X, this.rangeButton.ClientRectangle.Y);

            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "DateRangePickerPlugin",
                Parameters = new PluginParameters().Add("POSITION", new Point(p.X - 8, p.Y + 9)).Add("PARAMETER", new TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters.DatePickerParams
                {
                    Callback = arg =>
                        {
                            // The picker returns the chosen range. The table is reloaded and the
                            // button caption is refreshed to match it.
                            this.range = arg.RangeSelector;
                            this.PopulateTable();
                            this.UpdateRangeButtonText();
                        },
                    Format = TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters.DatePickerPluginFormat.Short,
                    RangeSelector = new DateTimeRange(this.range),
                    Ranges = AllowedRanges()
                })
            });
        }

        private void EventTypeController_AplyFiltration()
        {
            // Rows already in the table were filtered by the old check state, so the cache is
            // rebuilt and the table fully reloaded.
            CacheAllowedEventTypes();
            this.PopulateTable();
        }

        private void PopulateTable()
        {
            // Only the latest load should keep filling the table. The earlier task sees its token
            // cancelled and stops at its next check.
            if(populateTableCancelationTokenSource != null)
            {
                populateTableCancelationTokenSource.Cancel();
                populateTableCancelationTokenSource.Dispose();
            }
            populateTableCancelationTokenSource = new CancellationTokenSource();

            // The range bounds and the token are captured before the task starts, so a later range
            // change or a new load does not alter this run.
            var from = range.From;
            var to = range.To;
            var token = populateTableCancelationTokenSource.Token;

            Task.Factory.StartNew(
                () =>
                    {
                        this.table.SaveGroupsState();
                        this.table.SuspendDrawing = true;
                        this.table.ClearAll();

                        // History for the selected range is fetched on the background task, not on
                        // the calling thread.
                        var events = Core.Instance.Loggers.GetHistory(from, to);

                        // Replay keeps only the tail of the returned list. For example, with
                        // RowsLimit 10000 and 12500 events, startIndex is 2500, so the last 10000
                        // events are replayed. Filtering happens after this cut, so fewer rows
                        // than the limit can appear.
                        int startIndex = this.table.RowsLimit == 0 || events.Count <= this.table.RowsLimit ?
                                    0 :
                                    events.Count - this.table.RowsLimit;

                        for (int i = events.Count, j = startIndex; j < i; j++)
                        {
                            if (this.allowedEventType[events[j].Type])
                            {
                                this.Logger_OnNewLog(events[j]);
                            }

                            // The token is checked after each event, so a superseded load stops
                            // within one iteration, before regrouping and sorting.
                            if (token.IsCancellationRequested)
                            {
                                return;
                            }
                        }

                        // Groups are rebuilt, drawing is resumed and rows are resorted once, after
                        // the whole batch is added, instead of once per row.
                        this.table.Regroup();
                        this.table.SuspendDrawing = false;
                        this.table.Resort();
                    },
                token);
        }

        private TableStringFilterMenuItem GetFilterItem(LoggingLevel item)
        {
            // First throws if no filter item carries this level, so it works only for the five
            // levels in the filter menu.
            return this.eventTypeController.filterMenu.Items.First(i => (LoggingLevel)i.Tag == item);
        }

        private void CacheAllowedEventTypes()
        {
            // Order and OrderFill events are always shown, while Strategy and Helpers events are
            // always hidden, whatever the filter says.
            this.allowedEventType[LoggingLevel.Order] = true;
            this.allowedEventType[LoggingLevel.OrderFill] = true;

            this.allowedEventType[LoggingLevel.Strategy] = false;
            this.allowedEventType[LoggingLevel.Helpers] = false;

            bool somethingsChecked = this.eventTypeController.filterMenu.Items.Any(i => i.IsChecked);

            // If no box is checked, all five filterable levels are allowed. For example, with
            // every box cleared, somethingsChecked is false and each line evaluates to true.
            this.allowedEventType[LoggingLevel.Exception] = this.GetFilterItem(LoggingLevel.Exception).IsChecked || !somethingsChecked;
            this.allowedEventType[LoggingLevel.System] = this.GetFilterItem(LoggingLevel.System).IsChecked || !somethingsChecked;
            this.allowedEventType[LoggingLevel.Trading] = this.GetFilterItem(LoggingLevel.Trading).IsChecked || !somethingsChecked;
            this.allowedEventType[LoggingLevel.LoadingHistory] = this.GetFilterItem(LoggingLevel.LoadingHistory).IsChecked || !somethingsChecked;
            this.allowedEventType[LoggingLevel.DataLatency] = this.GetFilterItem(LoggingLevel.DataLatency).IsChecked || !somethingsChecked;
        }

        private void UpdateRangeButtonText()
        {
            // After the caption is set to the range's short date text, the toolbar background is
            // marked dirty.
            rangeButton.Text = range.ToShortDateString();
            toolBarRenderer.BGisDirty();
        }

        /// <summary>
        /// A new dictionary is built on each call. It provides both the default range in Initialize
        /// and the preset list shown in the date picker.
        /// </summary>
        private static Dictionary<string, DateTimeRange> AllowedRanges()
        {
            return new Dictionary<string, DateTimeRange>
            {
                ["Today"] = new DateTimeRange(Period.DAY1),
                ["Yesterday"] = new DateTimeRange(Period.DAY1, Period.DAY1),
                ["Last 7 Days"] = new DateTimeRange(Period.WEEK1, DateTimeRangeType.Backwards),
                ["This Month"] = new DateTimeRange(Period.MONTH1),
                ["Last Month"] = new DateTimeRange(Period.MONTH1, DateTimeRangeType.Backwards)
            };
        }
    }
}
