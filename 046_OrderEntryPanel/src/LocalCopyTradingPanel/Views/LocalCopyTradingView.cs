/*
 * Builds and maintains a copy-trading panel laid out on a grid: a toolbar with an add button in
 * row 0, the bots table in row 1, a splitter in row 2, and a logs toolbar sharing row 3 with the
 * logs table. The constructor creates and places the controls, and BindContext then ties them to
 * string-named context properties and commands. A new bot collection rebuilds the bots table, and
 * add/remove notifications on it insert or delete single rows, each carrying cell-level command
 * bindings. Every row-level binding made in AddBotRow or CreateLogTableItem has a matching Unbind
 * call that runs before the row is removed or the table cleared. Dispose detaches the
 * connection-state handler before disposing the controls.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Windows.Input;
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.Convertors;
using LocalCopyTradingPanel.Misc;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace LocalCopyTradingPanel.Views
{
    /// <summary>
    /// View half of a BindableView pair; the string keys in the Bind calls name context properties,
    /// and the Bindable attributes below expose this view's own properties to the same binding
    /// mechanism.
    /// </summary>
    public class LocalCopyTradingView: BindableView, ILocalizable, IThemeChanged
    {
        internal Table LogsTable => this.logsTable;

        /// <summary>
        /// The setter stores a fresh ObservableCollection copied from the incoming sequence, so the
        /// CollectionChanged subscription is made on that copy in the field. When the comparer
        /// reports the new items equal to the current ones, SetValue returns false and neither the
        /// handlers nor the table are touched.
        /// </summary>
        [Bindable("items")]
        private ObservableCollection<LocalCopyTradingBot> Bots
        {
            get => this.bots;
            set
            {
                // Captured before SetValue overwrites the field, so the handler can still be
                // detached from the old collection afterwards.
                var previousItems = this.bots;

                if (!this.SetValue(ref this.bots, new ObservableCollection<LocalCopyTradingBot>(value), LocalCopyTradingPanel.ItemsEqualityComparer))
                {
                    return;
                }

                if (previousItems is not null)
                {
                    previousItems.CollectionChanged -= this.BotsOnCollectionChanged;
                }

                if (this.Bots is not null)
                {
                    this.Bots.CollectionChanged += this.BotsOnCollectionChanged;
                }

                // A replaced collection gets a full rebuild; later single-item changes go through
                // BotsOnCollectionChanged instead.
                this.RepopulateBotsTable();
            }
        }

        /// <summary>
        /// Holds the table items built by the "logs" converter in BindContext; the converter reads
        /// it on the next conversion to remove the previous rows.
        /// </summary>
        [Bindable("logs")]
        private IList<LocalCopyTradingLogTableItem> LogItems
        {
            get;
            set;
        }

        /// <summary>
        /// Run by BotsTableOnSelectionChanged with the first selected bot, or null when nothing is
        /// selected.
        /// </summary>
        [Bindable("selectCommand")]
        private ICommand SelectItemCommand
        {
            get;
            set;
        }

        public LocalCopyTradingView(INativeWindow window, Table botsTable, Table logsTable)
        {
            this.botsTable = botsTable;
            this.botsTable.Layout.Row = 1;
            this.botsTable.Layout.Column = 0;
            this.botsTable.AddToEnd = true;
            this.botsTable.SelectionChanged += this.BotsTableOnSelectionChanged;
            // Column indices used here must match the cell indices in AddBotRow: 4 is the run
            // checkbox, 5 the colored state cell, 6 the run/stop button, 7 edit and 8 delete.
            this.botsTable.columns[6].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            // Column 4 is hidden, but its checkbox cells are still bound to isActiveCommand in
            // each row.
            this.botsTable.columns[4].Hidden = true;
            this.botsTable.columns[4].Visible = false;
            // Called after the visibility change to column 4.
            this.botsTable.UpdateSortedColumns();
            // Menu item texts are set in Localize, commands in BindContext, and the run/stop
            // visibility and command parameters in UpdateContextMenuItems.
            this.botsTable.ContextMenuItems.Add(this.addBotMenuItem = new NativeMenuItem());
            this.botsTable.ContextMenuItems.Add(new NativeMenuSeparator());
            this.botsTable.ContextMenuItems.Add(this.runStopMenuItem = new NativeMenuItem());
            this.botsTable.ContextMenuItems.Add(this.editBotMenuItem = new NativeMenuItem());
            this.botsTable.ContextMenuItems.Add(this.removeBotMenuItem = new NativeMenuItem());
            // The three button columns are excluded from filtering.
            this.botsTable.columns[6].AllowFiltering = false;
            this.botsTable.columns[7].AllowFiltering = false;
            this.botsTable.columns[8].AllowFiltering = false;

            this.toolBarRenderer = new ToolBarRenderer(window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
            this.toolBarRenderer.Layout.Row = 0;
            this.toolBarRenderer.Padding = new NativeThickness(5, 5, 5, 5);
            // Image-only button drawn from a glyph; its command is bound to addCommand in
            // BindContext.
            this.toolBarRenderer.AddItem(this.addBotButton = new ToolBarRendererButtonItem
            {
                Width = 20,
                Height = 20,
                Padding = 5,
                Mode = ToolBarRendererImageButtonItemMode.ImageOnly,
                Glyph = "\uE914"
            });

            // Height splitter placed in row 2, between the bots table and the logs area.
            this.splitter = window.CreateSplitterControl(NativeSplitterType.Height);
            this.splitter.Layout.Row = 2;
            this.splitter.Layout.Column = 0;

            this.logsToolbar = new ToolBarRenderer(window);
            this.logsToolbar.Initialize();
            this.logsToolbar.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
            this.logsToolbar.Layout.Row = 3;
            // This 30-pixel height matches the 30-pixel top margin that OnLayoutUpdated gives the
            // logs table, which shares row 3 with this toolbar.
            this.logsToolbar.Layout.Height = 30;
            this.logsToolbar.Padding = new NativeThickness(5, 5, 5, 5);
            this.logsToolbar.AddItem(this.rangeComboBox = new ToolbarRendererComboBoxItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5
            });
            // The from, to and load buttons start hidden; BindContext shows them only while the
            // selected logs range is Custom.
            this.logsToolbar.AddItem(this.fromButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Visible = false
            });
            this.logsToolbar.AddItem(this.toButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Visible = false
            });
            this.logsToolbar.AddItem(this.loadButton = new ToolBarRendererButtonItem
            {
                Width = 95,
                Height = 20,
                TextCorrectionY = -2,
                Padding = 5,
                ContentType = ToolBarRendererButtonItemContentType.TextOnly,
                FontBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor),
                Text = loc._("Load").ToUpper(),
                Visible = false
            });

            this.logsTable = logsTable;
            // The logs table is initialized here from a new item instance before its columns are
            // configured; botsTable is not initialized in this class.
            this.logsTable.Initialize(new LocalCopyTradingLogTableItem(), null);
            this.logsTable.Layout.Row = 3;
            this.logsTable.Layout.Column = 0;
            // Column 3 holds the per-row button that CreateLogTableItem binds to openOeCommand.
            this.logsTable.columns[3].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            this.logsTable.ContextMenuItems.Add(this.copyLogsMenuItem = new NativeMenuItem
            {
                Action = _ =>
                {
                    this.logsTable.CopyAction();
                }
            });
            this.logsTable.ContextMenuItems.Add(this.clearLogsMenuItem = new NativeMenuItem());

            // Removed again in Dispose; while attached, every connection state change refreshes
            // the bots table.
            Core.Instance.Connections.ConnectionStateChanged += this.ConnectionsOnConnectionStateChanged;
        }

        /// <summary>
        /// Each binding ends with ApplyValue, so the control takes the context's current value when
        /// the binding is made rather than waiting for the next change.
        /// </summary>
        protected override void BindContext()
        {
            base.BindContext();

            this.Bind(this.toolBarRenderer, "visible", "showToolbar").ApplyValue();

            this.Bind(this.addBotButton, "command", "addCommand").ApplyValue();
            this.Bind(this.splitter.Layout, "visible", "showLogs").ApplyValue();
            this.Bind(this.logsToolbar.Layout, "visible", "showLogs").ApplyValue();
            this.Bind(this.logsTable.Layout, "visible", "showLogs").ApplyValue();
            // With no target object, "items" binds to this view's Bindable property of that name,
            // so the Bots setter runs and the bots table is rebuilt.
            this.Bind("items").ApplyValue();
            this.Bind("selectCommand").ApplyValue();

            this.Bind(this.addBotMenuItem, "command", "addCommand").ApplyValue();
            this.Bind(this.runStopMenuItem, "command", "isActiveCommand").ApplyValue();
            this.Bind(this.editBotMenuItem, "command", "editCommand").ApplyValue();
            this.Bind(this.removeBotMenuItem, "command", "deleteCommand").ApplyValue();

            this.Bind(this.rangeComboBox, "items", "allowedLogsRanges")
                .WithConvertor(new DateTimeRangesToComboItemsConverter())
                .ApplyValue();

            this.Bind(this.rangeComboBox, "selectedItem", "logsRange")
                .WithConvertor(new DateTimeRangeToComboItemConverter())
                .ApplyValue();

            // The from, to and load buttons share this condition: choosing any range type other
            // than Custom hides all three, and choosing Custom shows them.
            this.Bind(this.fromButton, "visible", "logsRange")
                .WithConvertor(new ValueConverter<DateTimeRange>(r => r.RangeType == DateTimeRangeType.Custom))
                .ApplyValue();

            // The context value is UTC; the button shows it as a short date in the platform's
            // selected time zone, and the callback marks the toolbar background dirty so the new
            // text gets redrawn.
            this.Bind(this.fromButton, "text", "from")
                .WithConvertor(new ValueConverter<DateTime>(from => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(from).ToShortDateString()))
                .WithApplyCallback(() => this.logsToolbar.BGisDirty())
                .ApplyValue();

            this.Bind(this.fromButton, "command", "setCustomFromCommand").ApplyValue();

            this.Bind(this.toButton, "visible", "logsRange")
                .WithConvertor(new ValueConverter<DateTimeRange>(r => r.RangeType == DateTimeRangeType.Custom))
                .ApplyValue();

            this.Bind(this.toButton, "text", "to")
                .WithConvertor(new ValueConverter<DateTime>(to => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(to).ToShortDateString()))
                .WithApplyCallback(() => this.logsToolbar.BGisDirty())
                .ApplyValue();

            this.Bind(this.toButton, "command", "setCustomToCommand").ApplyValue();

            this.Bind(this.loadButton, "visible", "logsRange")
                .WithConvertor(new ValueConverter<DateTimeRange>(r => r.RangeType == DateTimeRangeType.Custom))
                .ApplyValue();

            this.Bind(this.loadButton, "command", "loadLogsCustomRangeCommand").ApplyValue();

            this.Bind(this.clearLogsMenuItem, "command", "clearLogsCommand").ApplyValue();

            // Three paths keep the logs table in step with the context. A whole new collection
            // goes through the converter, which first removes and unbinds every row in LogItems
            // and then builds items for the new events. Single added events go through the items
            // factory, and a clear goes through the clear callback.
            this.Bind("logs")
                .WithConvertor(new ValueConverter<ObservableCollection<LocalCopyTradingLoggerEvent>>(value =>
                    {
                        if (this.LogItems is not null)
                        {
                            foreach (LocalCopyTradingLogTableItem tableItem in this.LogItems)
                            {
                                TableRow row = this.logsTable.RemoveItem(tableItem.ItemId);
                                this.UnbindLogsRow(row);
                            }

                            this.logsTable.UpdateAllItems();
                        }

                        // CreateLogTableItem adds a row to the table as a side effect; ToList
                        // forces that to happen now instead of whenever the lazy Select is
                        // enumerated.
                        return value.Select(loggerEvent => this.CreateLogTableItem(loggerEvent)).ToList();
                    }))
                .WithItemsFactory(o =>
                {
                    if (o is LocalCopyTradingLoggerEvent loggerEvent)
                    {
                        return this.CreateLogTableItem(loggerEvent);
                    }
                    else
                    {
                        // Any object that is not a logger event produces no table item.
                        return null;
                    }
                })
                .WithClearItemsCallback(() =>
                {
                    // Drawing stays suspended while rows are unbound and the table cleared, and is
                    // turned back on at the end.
                    this.logsTable.SuspendDrawing = true;

                    foreach (TableRow row in this.logsTable.RowsArray)
                    {
                        this.UnbindLogsRow(row);
                    }

                    this.logsTable.ClearAll();

                    this.logsTable.SuspendDrawing = false;
                });
        }

        /// <summary>
        /// The run/stop item is left out because its text depends on the selected bot and is set in
        /// UpdateContextMenuItems.
        /// </summary>
        public void Localize()
        {
            this.addBotMenuItem.Text = TradingPlatform.BusinessLayer.loc._("Add bot");
            this.editBotMenuItem.Text = TradingPlatform.BusinessLayer.loc._("Edit bot settings");
            this.removeBotMenuItem.Text = TradingPlatform.BusinessLayer.loc._("Remove bot");
            
            this.logsTable.NoDataMessage = loc._("Logs for selected copy trading bot");
            this.logsTable.Localize();

            this.copyLogsMenuItem.Text = TradingPlatform.BusinessLayer.loc._("Copy");
            this.clearLogsMenuItem.Text = TradingPlatform.BusinessLayer.loc._("Clear table");
        }

        /// <summary>
        /// Only the logs table is told about the theme change.
        /// </summary>
        public void OnThemeChanged()
        {
            this.logsTable.OnThemeChanged();
        }

        public override void Dispose()
        {
            // Detached first, so a connection event arriving during disposal cannot call
            // UpdateAllItems on the bots table after it is disposed.
            Core.Instance.Connections.ConnectionStateChanged -= this.ConnectionsOnConnectionStateChanged;

            this.toolBarRenderer.Dispose();
            this.addBotButton.Dispose();
            this.rangeComboBox.Dispose();
            this.fromButton.Dispose();
            this.toButton.Dispose();
            this.loadButton.Dispose();

            this.botsTable.Dispose();
            this.logsToolbar.Dispose();
            this.logsTable.Dispose();

            base.Dispose();
        }

        /// <summary>
        /// Applies the window's non-client margins to each control. A hidden toolbar gets height 0.
        /// When the logs toolbar is hidden, the bots table spans rows 1 to 3 (RowSpan 3), so it
        /// fills the space left by the splitter and logs; otherwise it spans row 1 only.
        /// </summary>
        public void OnLayoutUpdated(NativeThickness nonClientMargin)
        {
            this.toolBarRenderer.Layout.Margin = new NativeThickness(nonClientMargin.Left, nonClientMargin.Top, nonClientMargin.Right, 0);
            this.toolBarRenderer.Layout.Height = this.toolBarRenderer.Visible ? 30 : 0;

            if (this.botsTable is not null)
            {
                this.botsTable.Layout.Margin = new NativeThickness(nonClientMargin.Left, 0, nonClientMargin.Right, 0);
                this.botsTable.Layout.RowSpan = this.logsToolbar.Visible ? 1 : 3;
            }

            this.splitter.Layout.Margin = new NativeThickness(nonClientMargin.Left, 0, nonClientMargin.Right, 0);
            this.logsToolbar.Layout.Margin = new NativeThickness(nonClientMargin.Left, 0, nonClientMargin.Right, 0);
            // The 30-pixel top margin keeps the logs table below the 30-pixel logs toolbar placed
            // in the same grid row.
            this.logsTable.Layout.Margin = new NativeThickness(nonClientMargin.Left, 30, nonClientMargin.Right, nonClientMargin.Bottom);
        }

        /// <summary>
        /// Old items are removed before new ones are added, so a Replace notification swaps the
        /// bot's row.
        /// </summary>
        private void BotsOnCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.OldItems is not null)
            {
                foreach (LocalCopyTradingBot bot in e.OldItems)
                {
                    this.RemoveBotRow(bot);
                }
            }

            if (e.NewItems is not null)
            {
                foreach (LocalCopyTradingBot bot in e.NewItems)
                {
                    this.AddBotRow(bot);
                }
            }
        }

        /// <summary>
        /// Refreshes every bot row for a state change on any connection.
        /// </summary>
        private void ConnectionsOnConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
        {
            this.botsTable.UpdateAllItems();
        }

        /// <summary>
        /// FirstOrDefault yields null for an empty selection, and that null is still passed to the
        /// select command.
        /// </summary>
        private void BotsTableOnSelectionChanged(object sender, global::System.EventArgs e)
        {
            LocalCopyTradingBot bot = this.botsTable.GetSelectedItems<LocalCopyTradingBot>().FirstOrDefault();
            this.TryExecuteCommand(this.SelectItemCommand, bot);
        }

        /// <summary>
        /// Builds one bot row. Cell 5's color is bound to the bot's own isActive, while the
        /// checkbox and button cells bind to commands on the view's context. UnbindBotRow must undo
        /// every binding made here.
        /// </summary>
        private void AddBotRow(LocalCopyTradingBot bot)
        {
            TableRow row = this.botsTable.AddItem(new LocalCopyTradingTableItem(bot));

            row.cells[4].ReadOnly = false;
            row.cells[4].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Checkbox
            };

            // Example: an active bot shows cell 5 in the theme's success color, and a stopped one
            // in its danger color.
            this.Bind(row.cells[5], "foregroundColor", bot, "isActive")
                .WithConvertor(new ValueConverter<bool>(isActive => isActive ? Application.Instance.Themes.SelectedTheme.SuccessColor : Application.Instance.Themes.SelectedTheme.DangerColor))
                .ApplyValue();

            // The hidden checkbox in cell 4 and the button in cell 6 both bind to the same
            // isActiveCommand.
            this.Bind(row.cells[4].QuickTableEditingInfo, "command", "isActiveCommand").ApplyValue();

            row.cells[7].ReadOnly = false;
            row.cells[7].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE95C"
            };

            this.Bind(row.cells[7].QuickTableEditingInfo, "command", "editCommand").ApplyValue();

            row.cells[8].ReadOnly = false;
            row.cells[8].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = true,
                ButtonGlyph = "\uE907"
            };

            this.Bind(row.cells[8].QuickTableEditingInfo, "command", "deleteCommand").ApplyValue();

            row.cells[6].ReadOnly = false;
            // Unlike the edit and delete buttons, this button is not image-only and has no glyph.
            row.cells[6].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                OnlyImageForButton = false
            };
            
            this.Bind(row.cells[6].QuickTableEditingInfo, "command", "isActiveCommand").ApplyValue();
        }

        private void RemoveBotRow(LocalCopyTradingBot bot)
        {
            // Rows are matched by the table item's ItemId against the bot's UniqueId;
            // SingleOrDefault throws if more than one row matches.
            TableRow row = this.botsTable.GetRows<LocalCopyTradingTableItem>(i => i.ItemId == bot.UniqueId).SingleOrDefault();

            // A bot with no row is ignored.
            if (row is null)
            {
                return;
            }

            // Bindings are removed while the row's cells can still be reached, before the row
            // leaves the table.
            this.UnbindBotRow(row);
            this.botsTable.RemoveItem(row.item.ItemId);
            
            this.botsTable.UpdateAllItems();
        }

        /// <summary>
        /// Unbinds the same five targets that AddBotRow binds: cell 5 itself and the editing info
        /// of cells 4, 7, 8 and 6.
        /// </summary>
        private void UnbindBotRow(TableRow row)
        {
            this.Unbind(row.cells[5]);
            this.Unbind(row.cells[4].QuickTableEditingInfo);
            this.Unbind(row.cells[7].QuickTableEditingInfo);
            this.Unbind(row.cells[8].QuickTableEditingInfo);
            this.Unbind(row.cells[6].QuickTableEditingInfo);
        }

        private void RepopulateBotsTable()
        {
            // Unbinding has to come before ClearAll, because the old rows can no longer be reached
            // through RowsArray once the table is cleared.
            foreach (TableRow row in this.botsTable.RowsArray)
            {
                this.UnbindBotRow(row);
            }

            this.botsTable.SuspendDrawing = true;
            this.botsTable.ClearAll();

            // Bots is the copied collection, so every row is rebuilt from the view's own snapshot.
            foreach (LocalCopyTradingBot bot in this.Bots)
            {
                this.AddBotRow(bot);
            }

            this.botsTable.SuspendDrawing = false;
        }

        /// <summary>
        /// Log rows carry one binding, on cell 3, which CreateLogTableItem makes.
        /// </summary>
        private void UnbindLogsRow(TableRow row)
        {
            this.Unbind(row.cells[3].QuickTableEditingInfo);
        }

        /// <summary>
        /// Prepares the bots context menu from the first selected bot. With no selection, run/stop
        /// is hidden and edit/remove are disabled, though they still receive a parameter carrying a
        /// null bot.
        /// </summary>
        internal void UpdateContextMenuItems()
        {
            LocalCopyTradingBot bot = this.botsTable.GetSelectedItems<LocalCopyTradingBot>().FirstOrDefault();
            
            this.runStopMenuItem.Visible = bot is not null;

            if (bot is not null)
            {
                // The label follows the bot's current state: "Stop bot" for an active bot, "Run
                // bot" for a stopped one.
                this.runStopMenuItem.Text = bot.IsActive ? TradingPlatform.BusinessLayer.loc._("Stop bot") : TradingPlatform.BusinessLayer.loc._("Run bot");
                this.runStopMenuItem.CommandParameter = new TableCommandParameters(this.botsTable, null, bot);
            }
            
            this.editBotMenuItem.Enabled = bot is not null;
            this.editBotMenuItem.CommandParameter = new TableCommandParameters(this.botsTable, null, bot);
            
            this.removeBotMenuItem.Enabled = bot is not null;
            this.removeBotMenuItem.CommandParameter = new TableCommandParameters(this.botsTable, null, bot);
        }

        /// <summary>
        /// Adds the row directly to the logs table and returns the item, so each caller gets a row
        /// already in the table. The cell 3 button is drawn only for events that carry order
        /// request parameters, and is bound to openOeCommand.
        /// </summary>
        private LocalCopyTradingLogTableItem CreateLogTableItem(LocalCopyTradingLoggerEvent loggerEvent)
        {
            LocalCopyTradingLogTableItem tableItem = new LocalCopyTradingLogTableItem(loggerEvent);

            TableRow row = this.logsTable.AddItem(tableItem);
            row.cells[3].ReadOnly = false;
            row.cells[3].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button,
                IsDrawControl = loggerEvent.OrderRequestParameters != null
            };

            this.Bind(row.cells[3].QuickTableEditingInfo, "command", "openOeCommand").ApplyValue();

            return tableItem;
        }

        /// <summary>
        /// The constructor assigns all of these except bots, which only the Bots setter sets.
        /// </summary>
        private readonly Table botsTable;
        private ObservableCollection<LocalCopyTradingBot> bots;
        private readonly NativeMenuItem addBotMenuItem;
        private readonly NativeMenuItem runStopMenuItem;
        private readonly NativeMenuItem editBotMenuItem;
        private readonly NativeMenuItem removeBotMenuItem;
        private readonly NativeMenuItem copyLogsMenuItem;
        private readonly NativeMenuItem clearLogsMenuItem;

        private readonly ToolBarRenderer toolBarRenderer;
        private readonly ToolBarRendererButtonItem addBotButton;

        private readonly INativeControl splitter;

        private readonly ToolBarRenderer logsToolbar;
        private readonly ToolbarRendererComboBoxItem rangeComboBox;
        private readonly ToolBarRendererButtonItem fromButton;
        private readonly ToolBarRendererButtonItem toButton;
        private readonly ToolBarRendererButtonItem loadButton;
        /// <summary>
        /// Set from the constructor argument; the constructor initializes it and gives it its copy
        /// and clear menu items.
        /// </summary>
        private readonly Table logsTable;
    }
}
