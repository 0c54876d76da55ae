/*
 * Shows open and closed trading positions in one table and keeps its rows in step with the
 * platform's position events, with per-row buttons that close positions or cancel orders after the
 * user confirms. Initialize subscribes to the four Core position events, sets up columns and
 * registers linking. Populate then fills the table from the union of open and closed positions,
 * and every row goes through AddRow, which makes five cells into buttons. A button click reaches
 * On_AfterButtonItem, which asks through ShowConfirmation and runs the trading call on a
 * background task. Theme changes and the Loaded state recolour named alerts, and Dispose undoes
 * the subscriptions made in Initialize.
 */
namespace OrdersPanel.Positions
{
    using OrdersPanel.Common;
    using OrdersPanel.Positions.Extensions;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Clustering.Model;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Table;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Interfaces;
    using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;
    using TradingPlatform.PresentationLayer.Renderers.Table;
    using TradingPlatform.PresentationLayer.Renderers.Table.EditingControls;

    /// <summary>
    /// Acts as a linking source for the symbol and account scopes and, as an argument provider,
    /// supplies the selected row's account when account linking asks for one.
    /// </summary>
    public class PositionsPanel : BaseClass, ILinkable, ILinkingArgumentProvider
    {
        /// <summary>
        /// Serves as the plugin Name and as the sending source passed to Flatten and CancelOrders,
        /// so those requests carry this panel's name.
        /// </summary>
        private const string SENDING_SOURCE = nameof(PositionsPanel);
        /// <summary>
        /// Set in Initialize and attached to the time column; CreateTableItem and TimeFormatChanged
        /// both read CurrentTimeFormat from it, so rows can only be built once Initialize has
        /// assigned it.
        /// </summary>
        protected TimeAdditionalColumnSettings TimeAdditionalColumnSettings;

        /// <summary>
        /// Registration data read by the host: panel group, HTML template, short name, sort index,
        /// facade browser usage and a custom property that allows manual creation of the panel.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = SENDING_SOURCE,
                Title = loc.key("Positions"),
                FolderName = "OrdersPanel",
                TemplateName = "positionsLayout.html",
                Group = PluginGroup.Panel,
                ShortName = "Pos",
                SortIndex = 10,
                HelpURL = "https://help.mitano.com/portfolio-panels/positions",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.Facade
                },
                CustomProperties = new Dictionary<string, object>
                {
                    {"ALLOW_MANUAL_CREATION", true}
                },
            };
        }

        public List<Position> SelectedPositions => this.table.GetSelectedPositions();

        protected override TableItem AssociatedTableItem => new PositionTableItem();

        /// <summary>
        /// Built over this panel's own table, so the hot buttons work on the same rows the panel
        /// shows.
        /// </summary>
        protected override HotButtonsDescription HotButtonsDescription => new PositionsHotButtonsDescription(this.table);
        protected override string DoubleClickActionSettingItemText => "Close position by double click";

        /// <summary>
        /// The base call comes first because the rest relies on members it prepares;
        /// closed-position events reuse the open-position handlers, so both kinds share one table
        /// and are added and removed the same way.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            Core.Instance.PositionAdded += this.Instance_PositionAdded;
            Core.Instance.PositionRemoved += this.Instance_PositionRemoved;
            Core.Instance.ClosedPositionAdded += this.Instance_PositionAdded;
            Core.Instance.ClosedPositionRemoved += this.Instance_PositionRemoved;

            // The context menu manager wraps the table and receives the double-click setting as it
            // stands at this point; ShowContextMenu calls into it before each menu is shown.
            this.contextMenuManager = new ContextMenuManager(this.table);
            this.contextMenuManager.Initialize();
            this.contextMenuManager.IsAllowDoubleClickAction = this.IsAllowDoubleClickAction;

            this.TimeAdditionalColumnSettings = new TimeAdditionalColumnSettings();
            this.TimeAdditionalColumnSettings.TimeFormatChanged += this.TimeFormatChanged;

            // The five button columns are excluded from filtering and centred here, per column;
            // AddRow makes the matching cells of each row editable as buttons.
            if (this.table != null)
            {
                this.table.AfterButtonItem += this.On_AfterButtonItem;
                this.table.AllowShowUnit = true;

                this.table.columns[(int)PositionTableItem.Columns.TrailingStop].QuickTableColumnRenderer = new PositionsTrailingStopColumnRenderer();
                this.table.columns[(int)PositionTableItem.Columns.TimeAdditionalColumn].AdditionalSettings = this.TimeAdditionalColumnSettings;

                this.table.columns[(int)PositionTableItem.Columns.CloseButton].AllowFiltering = false;
                this.table.columns[(int)PositionTableItem.Columns.CloseButton].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
                this.table.columns[(int)PositionTableItem.Columns.CloseAllButton].AllowFiltering = false;
                this.table.columns[(int)PositionTableItem.Columns.CloseAllButton].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;

                this.table.columns[(int)PositionTableItem.Columns.CancelBuyButton].AllowFiltering = false;
                this.table.columns[(int)PositionTableItem.Columns.CancelBuyButton].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
                this.table.columns[(int)PositionTableItem.Columns.CancelSellButton].AllowFiltering = false;
                this.table.columns[(int)PositionTableItem.Columns.CancelSellButton].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
                this.table.columns[(int)PositionTableItem.Columns.CancelAllButton].AllowFiltering = false;
                this.table.columns[(int)PositionTableItem.Columns.CancelAllButton].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            }

            // Linking is limited to the symbol and account scopes and is configured to use the
            // table as its source.
            this.RegisterService<LinkingPluginService>(s =>
            {
                s.AllowedScopes = new LinkingScope[]
                {
                    LinkingScope.Symbol,
                    LinkingScope.Account,
                };
            }).UseTableAsSource();
        }

        /// <summary>
        /// Union removes duplicates using Position's default equality, so a position returned by
        /// both the open and the closed list is added only once; the rows are added inside
        /// PopulateTable's callback.
        /// </summary>
        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.PopulateTable(() =>
            {
                foreach (Position position in Core.Instance.Positions.Union(Core.Instance.ClosedPositions))
                {
                    this.AddRow(position);
                }
            });
        }

        /// <summary>
        /// Mirrors Initialize: the same handler serves both the open and the closed events, so
        /// every += has its own -= here; the null checks cover a panel whose table or settings were
        /// never created.
        /// </summary>
        public override void Dispose()
        {
            Core.Instance.PositionAdded -= this.Instance_PositionAdded;
            Core.Instance.PositionRemoved -= this.Instance_PositionRemoved;
            Core.Instance.ClosedPositionAdded -= this.Instance_PositionAdded;
            Core.Instance.ClosedPositionRemoved -= this.Instance_PositionRemoved;

            if (this.table != null)
            {
                this.table.AfterButtonItem -= this.On_AfterButtonItem;
            }
            if (this.TimeAdditionalColumnSettings != null)
            {
                this.TimeAdditionalColumnSettings.TimeFormatChanged -= this.TimeFormatChanged;
            }
            base.Dispose();
        }

        /// <summary>
        /// Rows are found by UniqueId, so the same removal works whether the position came from the
        /// open or the closed event.
        /// </summary>
        private void Instance_PositionRemoved(Position position) => this.table.RemoveItem(position.UniqueId);

        private void Instance_PositionAdded(Position position) => this.AddRow(position);

        /// <summary>
        /// Both the state and the event forward to the linking service registered in Initialize and
        /// look it up on each access.
        /// </summary>
        public LinkingState LinkingState => this.GetService<LinkingPluginService>().LinkingState;
        public event EventHandler<LinkingEntityEventArgs> LinkingStateChanged
        {
            add => this.GetService<LinkingPluginService>().LinkingStateChanged += value;
            remove => this.GetService<LinkingPluginService>().LinkingStateChanged -= value;
        }
        /// <summary>
        /// Only the account scope is handled. It returns true even when no row is selected, or when
        /// the first selected item is not a position row, and the argument then stays null. Every
        /// other scope returns false with a null argument. For example, with a row for a position
        /// on account A selected first, the argument is A.
        /// </summary>
        public bool TryGetLinkingArgument(LinkingScope scope, out object argument)
        {
            argument = null;
            if(scope is AccountLinkingScope)
            {
                var position = this.Table?.SelectedItems?.FirstOrDefault() as PositionTableItem;
                if(position != null)
                    argument = (position.DataObject as Position)?.Account;
                return true;
            }

            return false;
        }
        /// <summary>
        /// The manager updates its state before the base class shows the menu.
        /// </summary>
        protected override void ShowContextMenu(NativeContextMenu contextMenu)
        {
            this.contextMenuManager.OnShowContextMenu();
            base.ShowContextMenu(contextMenu);
        }

        /// <summary>
        /// Looks up five alerts by exact name and, when the first action of one fills rows, sets
        /// its text colour from the current theme. Alerts 1 and 3 get the buy colour and 2 and 4
        /// the sell colour. Alert 5 gets the primary text colour at alpha 130 of 255, about half
        /// opacity. An alert that is missing, or whose first action is of another type, is skipped.
        /// ApplyAlertTrigger(true) then reapplies the alerts so the new colours show. Any exception
        /// is logged rather than passed on, so a theme switch cannot fail here.
        /// </summary>
        private void FixAlertsColor()
        {
            try
            {
                if (this.table.alerts.alerts.FirstOrDefault(a => a.Name == "Coloring action 1") is TableAlert alert1 && alert1.actions.Count > 0 && alert1.actions[0] is FillRowCustomAction action1)
                {
                    action1.ForeColor = Application.Instance.Themes.SelectedTheme.BuyColor;
                }
                if (this.table.alerts.alerts.FirstOrDefault(a => a.Name == "Coloring action 2") is TableAlert alert2 && alert2.actions.Count > 0 && alert2.actions[0] is FillRowCustomAction action2)
                {
                    action2.ForeColor = Application.Instance.Themes.SelectedTheme.SellColor;
                }
                if (this.table.alerts.alerts.FirstOrDefault(a => a.Name == "Coloring action 3") is TableAlert alert3 && alert3.actions.Count > 0 && alert3.actions[0] is FillRowCustomAction action3)
                {
                    action3.ForeColor = Application.Instance.Themes.SelectedTheme.BuyColor;
                }
                if (this.table.alerts.alerts.FirstOrDefault(a => a.Name == "Coloring action 4") is TableAlert alert4 && alert4.actions.Count > 0 && alert4.actions[0] is FillRowCustomAction action4)
                {
                    action4.ForeColor = Application.Instance.Themes.SelectedTheme.SellColor;
                }
                if (this.table.alerts.alerts.FirstOrDefault(a => a.Name == "Coloring action 5") is TableAlert alert5 && alert5.actions.Count > 0 && alert5.actions[0] is FillRowCustomAction action5)
                {
                    action5.ForeColor = System.Drawing.Color.FromArgb(130, Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                }
                this.table.ApplyAlertTrigger(true);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Recolours only when the new state is Loaded; OnThemeChanged covers later theme switches.
        /// </summary>
        protected override void OnPluginStateChanged()
        {
            base.OnPluginStateChanged();
            if (this.PluginState == PluginState.Loaded)
                this.FixAlertsColor();
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();
            this.FixAlertsColor();
        }

        /// <summary>
        /// Copies the newly chosen format into the item of every row that holds a position, then
        /// redraws all items so the time column shows the new format at once.
        /// </summary>
        private void TimeFormatChanged()
        {
            foreach (var row in this.table.RowsArray)
            {
                if (row.item is PositionTableItem item)
                {
                    item.TimeFormat = this.TimeAdditionalColumnSettings.CurrentTimeFormat;
                }
            }
            this.table?.UpdateAllItems();
        }

        /// <summary>
        /// Called from Populate and from both add events. The table builds the row from the new
        /// item, and the five action cells are then made editable with button editing info; these
        /// are per-cell settings that the column setup in Initialize does not provide.
        /// </summary>
        private void AddRow(Position position)
        {
            TableRow row = this.table.AddItem(this.CreateTableItem(position));

            row.cells[(int)PositionTableItem.Columns.CloseButton].ReadOnly = false;
            row.cells[(int)PositionTableItem.Columns.CloseButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };

            row.cells[(int)PositionTableItem.Columns.CloseAllButton].ReadOnly = false;
            row.cells[(int)PositionTableItem.Columns.CloseAllButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };

            row.cells[(int)PositionTableItem.Columns.CancelBuyButton].ReadOnly = false;
            row.cells[(int)PositionTableItem.Columns.CancelBuyButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };

            row.cells[(int)PositionTableItem.Columns.CancelSellButton].ReadOnly = false;
            row.cells[(int)PositionTableItem.Columns.CancelSellButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };

            row.cells[(int)PositionTableItem.Columns.CancelAllButton].ReadOnly = false;
            row.cells[(int)PositionTableItem.Columns.CancelAllButton].QuickTableEditingInfo = new TableEditingInfo
            {
                ControlType = ControlType.Button
            };
        }

        /// <summary>
        /// Virtual so a derived panel can supply its own item. The item gets the time format
        /// current at creation, and later format changes reach it through TimeFormatChanged.
        /// </summary>
        protected virtual PositionTableItem CreateTableItem(Position position)
        {
            return new PositionTableItem(position, this.TimeAdditionalColumnSettings.CurrentTimeFormat);
        }

        /// <summary>
        /// The index is the clicked column, and clicks on rows that do not hold a Position are
        /// ignored. Each case builds a localized question and acts only when the user answers Yes.
        /// The trading call then runs through Task.Run, off the calling thread, and the returned
        /// task is not awaited.
        /// </summary>
        private void On_AfterButtonItem(TableItem item, int index)
        {
            if (!(item is PositionTableItem positionItem) || !(positionItem.DataObject is Position position))
                return;

            switch (index)
            {
                // Closes only this one position.
                case (int)PositionTableItem.Columns.CloseButton:
                    {
                        string confirmationMessage = loc.key($"Are you sure want to close {position.Side.ToString()} position on {position.Symbol.Name} for {position.Account?.Name}?");
                        this.ShowConfirmation(loc._(confirmationMessage), arg =>
                        {
                            if (arg == MessageBoxResult.Yes)
                            {
                                _ = Task.Run(() => Core.Instance.ClosePosition(position));
                            }
                        });
                    }
                    break;
                // Flattens the position's symbol on its account, closing the position and
                // cancelling every order there.
                case (int)PositionTableItem.Columns.CloseAllButton:
                    {
                        string confirmationMessage = loc.key($"Are you sure want to close position and cancel all orders on {position.Symbol?.Name} for {position.Account?.Name}?");
                        this.ShowConfirmation(loc._(confirmationMessage), arg =>
                        {
                            if (arg == MessageBoxResult.Yes)
                            {
                                _ = Task.Run(() => Core.Instance.AdvancedTradingOperations.Flatten(position.Symbol, position.Account, SENDING_SOURCE));
                            }
                        });
                    }
                    break;
                // Cancels only buy-side orders for the position's symbol and account; the sell
                // case below does the same for Side.Sell.
                case (int)PositionTableItem.Columns.CancelBuyButton:
                    {
                        string confirmationMessage = loc.key($"Are you sure want to cancel all buy orders on {position.Symbol?.Name} for {position.Account?.Name}?");
                        this.ShowConfirmation(loc._(confirmationMessage), arg =>
                        {
                            if (arg == MessageBoxResult.Yes)
                            {
                                _ = Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(position.Symbol, position.Account, Side.Buy, SENDING_SOURCE));
                            }
                        });
                    }
                    break;
                case (int)PositionTableItem.Columns.CancelSellButton:
                    {
                        string confirmationMessage = loc.key($"Are you sure want to cancel all sell orders on {position.Symbol?.Name} for {position.Account?.Name}?");
                        this.ShowConfirmation(loc._(confirmationMessage), arg =>
                        {
                            if (arg == MessageBoxResult.Yes)
                            {
                                _ = Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(position.Symbol, position.Account, Side.Sell, SENDING_SOURCE));
                            }
                        });
                    }
                    break;
                // Cancels orders for the symbol and account without a side filter, so both buy and
                // sell orders go.
                case (int)PositionTableItem.Columns.CancelAllButton:
                    {
                        string confirmationMessage = loc.key($"Are you sure want to cancel all orders on {position.Symbol?.Name} for {position.Account?.Name}?");
                        this.ShowConfirmation(loc._(confirmationMessage), arg =>
                        {
                            if (arg == MessageBoxResult.Yes)
                            {
                                _ = Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(position.Symbol, position.Account, SENDING_SOURCE));
                            }
                        });
                    }
                    break;
            }
        }

        /// <summary>
        /// With empty text nothing is shown and the callback never runs, so the action is not
        /// taken. The message box offers Yes and No and hands the answer to the callback. If
        /// showing it throws, the error is logged and the callback is not called.
        /// </summary>
        private void ShowConfirmation(string confirmationText, MessageBoxCallback callback)
        {
            if (string.IsNullOrEmpty(confirmationText))
                return;

            try
            {
                var messageBoxParameters = new MessageBoxParameters
                {
                    Message = confirmationText,
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = true,
                    NotShowNextTime = false,
                    Callback = callback
                };

                Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Static, so one list is built once and shared by every panel instance.
        /// </summary>
        public static List<Hotkey> Hotkeys { get; } = new List<Hotkey>
        {
            new CloseSelectedPositionsHotkey(),
            new CloseAllPositionsHotkey(),
            new ModifyPositionsHotkey(),
            new BreakEvenPositionsHotkey(),
            new FlattenAllHotkey(),
            new CloseNegativePositionsHotkey(),
            new ClosePositivePositionsHotkey(),
            new CloseLongPositionsHotkey(),
            new CloseShortPositionsHotkey(),
            new CloseSymbolPositionsHotkey(),
            new FlattenHotkey()
        };
    }
}
