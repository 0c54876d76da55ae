/*
 * Builds and runs the right-click menu of a positions table. Initialize creates the menu items,
 * nests the close and reverse groups and the breakeven offsets under parent items, adds them to
 * the table's context menu and hooks the table's selection and mouse-down events.
 * OnShowContextMenu is meant to run each time the menu opens: it enables or disables each item
 * from the trading status, the selected positions and the trading rules, and rebuilds the Quick
 * SL/TP submenu for the first selected position. Each handler reads the current selection, then
 * either opens a plugin screen or shows a confirmation whose Yes callback calls
 * PositionOperations. Initialize must run before OnShowContextMenu, because the menu item fields
 * stay null until then.
 */
using OrdersPanel.Common;
using OrdersPanel.Positions;
using OrdersPanel.Positions.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Positions
{
    /// <summary>
    /// Keeps one instance of each menu item in a field so OnShowContextMenu can change its Enabled
    /// state between openings. The table given to the constructor is the only source of the
    /// selection used by the handlers.
    /// </summary>
    public class ContextMenuManager : IContextMenuManager
    {
        #region Constants
        /// <summary>
        /// Keys passed as the third argument of ShowConfirmation. Every close action shares
        /// PLACE_CONFIRM, the SL/TP changes share MODIFY_CONFIRM and every reversal shares
        /// REVERSE_CONFIRM.
        /// </summary>
        private const string PLACE_CONFIRM = "ConfirmOrderPlacement";
        private const string MODIFY_CONFIRM = "ConfirmOrderPositionModification";
        private const string REVERSE_CONFIRM = "ConfirmPositionReversing";
        #endregion



        #region Fields
        private NativeMenuItem modifyPositionMI;
        /// <summary>
        /// Parent of the breakeven offset items. It is internal, unlike the other items, so code
        /// elsewhere in the assembly can reach it.
        /// </summary>
        internal NativeMenuItem modifySLToBreakevenMI;
        /// <summary>
        /// Gets no children in Initialize. OnShowContextMenu replaces its Items each time the menu
        /// opens while the item is enabled.
        /// </summary>
        private NativeMenuItem quickSlTpParentMI;

        /// <summary>
        /// The parent items closePositionParentMI and reverseParentMI group the close and reverse
        /// sub-items. Each parent is enabled when at least one of its children is.
        /// </summary>
        private NativeMenuItem closePositionParentMI;
        private NativeMenuItem closePositionMI;
        private NativeMenuItem closeAllBySymbolMI;
        private NativeMenuItem closeAllForAccountMI;
        private NativeMenuItem CloseAllMI;

        private NativeMenuItem reverseParentMI;
        private NativeMenuItem reverseMI;
        private NativeMenuItem reverseAllBySymbolMI;
        private NativeMenuItem reverseAllForAccountMI;
        private NativeMenuItem reverseAllMI;

        /// <summary>
        /// Table reference
        /// </summary>
        private readonly Table table;
        #endregion


        #region Properties
        /// <summary>
        /// Indicates that double click actions are available
        /// </summary>
        public bool IsAllowDoubleClickAction { get; set; }
        #endregion


        #region Constructors
        /// <summary>
        /// Only stores the table. No menu items or event handlers exist until Initialize runs.
        /// </summary>
        public ContextMenuManager(Table table)
        {
            this.table = table;
        }
        #endregion


        #region Methods
        /// <summary>
        /// Meant to run once. Each call creates new items, adds them to table.ContextMenuItems
        /// again and subscribes both table event handlers again.
        /// </summary>
        public void Initialize()
        {
            // Opens the close screen when exactly one position is selected. With any other count
            // it asks to confirm closing the selected positions.
            closePositionMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Close"),
                Action = ClosePosition
            };

            modifyPositionMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Modify"),
                Action = ModifyPositionItemClick
            };

            // Has no Action of its own. Clicks are handled by the offset children attached to it
            // further down.
            modifySLToBreakevenMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Modify SL to breakeven"),
            };

            quickSlTpParentMI = new NativeMenuItem()
            {
                Text = TradingPlatform.BusinessLayer.loc._("Quick SL/TP"),
            };

            // The bulk close items and Reverse all start with Visible false. OnShowContextMenu
            // changes only their Enabled state.
            closeAllBySymbolMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Close all by selected symbol"),
                Action = CloseBySymbol,
                Visible = false
            };

            closeAllForAccountMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Close all for selected account"),
                Action = CloseForAccount,
                Visible = false
            };

            CloseAllMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Close all positions..."),
                Action = CloseAll,
                Visible = false
            };

            reverseAllMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Reverse all positions..."),
                Action = ReverseAll,
                Visible = false
            };

            closePositionParentMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Close position"),
                Visible = false
            };

            // The separator splits the close for the current selection from the bulk closes by
            // symbol, by account and for all positions.
            closePositionParentMI.Items = new List<NativeMenuItem>
            {
                closePositionMI,
                new NativeMenuSeparator(),
                closeAllBySymbolMI,
                closeAllForAccountMI,
                CloseAllMI,
            };

            // The reverse sub-items mirror the close group: the selected positions first, then by
            // symbol, by account and all.
            reverseMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Reverse"),
                Action = Reverse,
                Visible = false
            };
            reverseAllBySymbolMI = new NativeMenuItem()
            {
                Text = TradingPlatform.BusinessLayer.loc._("Reverse all by selected (symbol + account)"),
                Visible = false,
                Action = ReverseBySymbol
            };
            reverseAllForAccountMI = new NativeMenuItem()
            {
                Text = TradingPlatform.BusinessLayer.loc._("Reverse all for selected account"),
                Visible = false,
                Action = ReverseForAccount
            };


            reverseParentMI = new NativeMenuItem
            {
                Text = TradingPlatform.BusinessLayer.loc._("Reverse"),
                Visible = false
            };
            reverseParentMI.Items = new List<NativeMenuItem>()
            {
                reverseMI,
                new NativeMenuSeparator(),
                reverseAllBySymbolMI,
                reverseAllForAccountMI,
                reverseAllMI
            };


            // Top-level order in the table menu is Close, Modify, breakeven, Quick SL/TP, the
            // Close position group and the Reverse group. The top-level Close item and the first
            // child of the Close position group are the same object, so one Enabled assignment
            // controls both.
            table.ContextMenuItems.Add(closePositionMI);
            table.ContextMenuItems.Add(modifyPositionMI);
            // Each offset item passes a fixed tick count from 0 to 5. Custom offset passes 0 with
            // customOffset true, which leaves the choice of offset to
            // PositionOperations.BreakEven. Each lambda ignores the clicked item and passes the
            // parent item instead.
            modifySLToBreakevenMI.Items = new List<NativeMenuItem>
            {
                new NativeMenuItem
                {
                    Text = TradingPlatform.BusinessLayer.loc._("Breakeven"),
                    Action = _ => ModifySlToBreakEven(modifySLToBreakevenMI, 0)
                },
                new NativeMenuItem
                {
                    Text =TradingPlatform.BusinessLayer.loc._("Breakeven + 1 ticks"),
                    Action = _ => ModifySlToBreakEven(modifySLToBreakevenMI, 1)
                },
                new NativeMenuItem
                {
                    Text =TradingPlatform.BusinessLayer.loc._("Breakeven + 2 ticks"),
                    Action = _ => ModifySlToBreakEven(modifySLToBreakevenMI, 2)
                },
                new NativeMenuItem
                {
                    Text = TradingPlatform.BusinessLayer.loc._("Breakeven + 3 ticks"),
                    Action = _ => ModifySlToBreakEven(modifySLToBreakevenMI, 3)
                },
                new NativeMenuItem
                {
                    Text = TradingPlatform.BusinessLayer.loc._("Breakeven + 4 ticks"),
                    Action = _ => ModifySlToBreakEven(modifySLToBreakevenMI, 4)
                },
                new NativeMenuItem
                {
                    Text = TradingPlatform.BusinessLayer.loc._("Breakeven + 5 ticks"),
                    Action = _ => ModifySlToBreakEven(modifySLToBreakevenMI, 5)
                },
                new NativeMenuSeparator(),
                new NativeMenuItem
                {
                    Text = TradingPlatform.BusinessLayer.loc._("Custom offset"),
                    Action = _ => ModifySlToBreakEven(modifySLToBreakevenMI, 0, true),
                },
            };
            table.ContextMenuItems.Add(modifySLToBreakevenMI);

            table.ContextMenuItems.Add(quickSlTpParentMI);

            table.ContextMenuItems.Add(closePositionParentMI);
            table.ContextMenuItems.Add(reverseParentMI);

            // The selection handler does no work because menu state is computed in
            // OnShowContextMenu. The mouse-down handler opens the close screen on a double click.
            table.SelectionChanged += Table_SelectionChanged;

            table.MouseDown += Table_MouseDown;


        }


        /// <summary>
        /// Click on "Modify" item in the context menu
        /// </summary>
        /// <param name="item">Item</param>
        private void ModifyPositionItemClick(NativeMenuItem item)
        {
            // Only a single selected position opens the modify screen. A null selection or a
            // selection of several positions does nothing.
            var selectedPositions = table.GetSelectedPositions();
            if (selectedPositions == null || selectedPositions.Count != 1)
                return;

            // The selected position is handed to the screen under the "PARAMETER" key. The marker
            // is "modifyPosition " followed by the position Id, so each position gets its own
            // marker.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "ModifyPositionScreen",
                Parameters = new PluginParameters("PARAMETER", selectedPositions[0]),
                Marker = "modifyPosition " + selectedPositions[0].Id,
            });
        }

        private void ModifySlToBreakEven(NativeMenuItem item, int offset, bool customOffset = false)
        {
            // Only the first selected position is moved to breakeven, even when more are selected.
            // An empty selection makes FirstOrDefault return null, and the method returns without
            // doing anything.
            var position = table.GetSelectedPositions().FirstOrDefault();
            if (position is null)
                return;
            PositionOperations.BreakEven(position, offset, customOffset);
        }

        private void ClosePosition(NativeMenuItem item)
        {
            // Exactly one selected position opens the close screen for it. Any other count,
            // including an empty selection, falls through to the confirmation for closing the
            // selected positions.
            var selectedPositions = table.GetSelectedPositions();
            if (selectedPositions.Count == 1)
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "ClosePositionScreen",
                    Parameters = new PluginParameters("PARAMETER", selectedPositions.FirstOrDefault())
                });
                return;
            }

            // The list was read before the prompt was shown, so Yes closes the positions that were
            // selected when the item was clicked.
            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.ClosePositions(selectedPositions);
            };

            Application.Instance.Notifications.ShowConfirmation(PositionsConfirmation.GetCloseSelectedConfirmation(table),
                messageBoxCallback, PLACE_CONFIRM);
        }

        private void CloseBySymbol(NativeMenuItem item)
        {
            // Only the first selected position's symbol is used. First needs a non-empty
            // selection, and OnShowContextMenu enables this item only when some position is
            // selected.
            var positions = table.GetSelectedPositions();
            var symbol = positions.First().Symbol;
            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.ClosePositionsBySymbol(symbol);
            };
            Application.Instance.Notifications.ShowConfirmation($"Are you sure want to close positions by {symbol.Name}?", messageBoxCallback, PLACE_CONFIRM);
        }
        private void CloseForAccount(NativeMenuItem item)
        {
            // Uses the first selected position's account, under the same non-empty selection rule
            // as CloseBySymbol.
            var positions = table.GetSelectedPositions();
            var account = positions.First().Account;
            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.ClosePositionsForAccount(account);
            };
            Application.Instance.Notifications.ShowConfirmation($"Are you sure want to close positions by {account}?", messageBoxCallback, PLACE_CONFIRM);
        }
        private void CloseAll(NativeMenuItem item)
        {

            // Needs no selection. OnShowContextMenu enables it whenever any position exists and
            // trading is Online.
            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.CloseAllPositions();
            };
            Application.Instance.Notifications.ShowConfirmation(PositionsConfirmation.GetCloseAllConfirmation(), messageBoxCallback, PLACE_CONFIRM);
        }


        private void Reverse(NativeMenuItem item)
        {
            // A single selected position gets a prompt that names its Id. Several selected
            // positions use the shared text for the selection from PositionsConfirmation.
            var selectedPositions = table.GetSelectedPositions();
            string confirmation;
            if (selectedPositions.Count == 1)
                confirmation = TradingPlatform.BusinessLayer.loc._("Are you sure want to reverse " + selectedPositions.Single().Id + "?");
            else
                confirmation = PositionsConfirmation.GetReverseSelectedConfirmation(table);

            MessageBoxCallback messageBoxCallback = result =>
            {
                // The selection is captured now, so the positions reversed are the ones selected
                // when the menu was used.
                if (result == MessageBoxResult.Yes)
                    PositionOperations.ReversePositions(selectedPositions);
            };
            Application.Instance.Notifications.ShowConfirmation(confirmation, messageBoxCallback, REVERSE_CONFIRM);
        }
        private void ReverseBySymbol(NativeMenuItem item)
        {
            // Uses the symbol of the first selected position. This item is enabled only when a
            // selection exists and reversing by that symbol is allowed.
            var positions = table.GetSelectedPositions();
            var symbol = positions.First().Symbol;
            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.ReversePositionsBySymbol(symbol);
            };
            Application.Instance.Notifications.ShowConfirmation(TradingPlatform.BusinessLayer.loc._("Are you sure want to reverse positions by " + symbol.Name + "?"), messageBoxCallback, REVERSE_CONFIRM);
        }
        private void ReverseForAccount(NativeMenuItem item)
        {
            // Uses the account of the first selected position. This item is enabled only when a
            // selection exists and reversing for that account is allowed.
            var positions = table.GetSelectedPositions();
            var account = positions.First().Account;
            MessageBoxCallback messageBoxCallback = result =>
            {
                // The account shown in the prompt is the one whose positions are reversed.
                if (result == MessageBoxResult.Yes)
                    PositionOperations.ReversePositionsByAccount(account);
            };
            Application.Instance.Notifications.ShowConfirmation(TradingPlatform.BusinessLayer.loc._($"Are you sure want to reverse positions by {account}?"), messageBoxCallback, REVERSE_CONFIRM);
        }
        private void ReverseAll(NativeMenuItem item)
        {
            // Needs no selection. OnShowContextMenu enables it from IsAllowed.ReverseAll alone,
            // once positions exist and trading is Online.
            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.ReverseAllPositions();
            };
            Application.Instance.Notifications.ShowConfirmation(PositionsConfirmation.GetReverseAllConfirmation(), messageBoxCallback, REVERSE_CONFIRM);
        }

        /// <summary>
        /// Set or Remove sl/tp to position. Handle click on QuickSlTpMenu item.
        /// </summary>
        /// <param name="item">clicked item</param>
        private void QuickSlTpItemClick(NativeMenuItem item)
        {
            try
            {
                // The clicked item must carry an SlTpHolder in its Tag. Items without one are
                // ignored.
                if (item?.Tag is not SlTpHolder slTpHolder)
                    return;

                var selectedItems = table.SelectedItems;

                // Only the first selected row is used, and only when its data object is a
                // Position.
                if (selectedItems.FirstOrDefault().DataObject is not Position positionForM)
                    return;

                // Builds the SL side of the prompt text. It uses the clicked holder when that
                // holder is an SL. Otherwise it uses the position's current stop as an absolute
                // trigger price, flagged as trailing when its order type behaves as a trailing
                // stop. It stays null when the position has no stop.
                SlTpHolder sltp = null;
                if (slTpHolder != null && slTpHolder.Type == CloseOrderType.SL) // handle click on RemoveSL
                    sltp = slTpHolder;
                else if (positionForM.StopLoss != null)
                {
                    var orderType = Core.Instance.GetOrderType(positionForM.StopLoss.OrderTypeId, positionForM.ConnectionId);
                    sltp = SlTpHolder.CreateSL(positionForM.StopLoss.TriggerPrice, PriceMeasurement.Absolute, orderType is { Behavior: OrderTypeBehavior.TrailingStop });
                }

                // Builds the TP side the same way. It uses the clicked holder when that holder is
                // a TP, otherwise the current take-profit price, or null when there is none.
                SlTpHolder tpholder = null;
                if (slTpHolder != null && slTpHolder.Type == CloseOrderType.TP) // handle click on RemoveTP
                    tpholder = slTpHolder;
                else if (positionForM.TakeProfit != null)
                    tpholder = SlTpHolder.CreateTP(positionForM.TakeProfit.Price);

                // This request only feeds OrderType.GetSLTPComfirmMessage to build the prompt
                // text. The method does not send it.
                var request = new ModifyOrderRequestParameters()
                {
                    Symbol = positionForM.Symbol,
                    StopLoss = sltp,
                    TakeProfit = tpholder,
                    Account = positionForM.Account,
                };

                // On Yes, the holder's type picks the operation: an SL holder goes to
                // ModifyStopLoss and any other type goes to ModifyTakeProfit. The position is read
                // from the selection again when the callback runs, not when the prompt is built.
                MessageBoxCallback messageBoxCallback = result =>
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        if (slTpHolder != null && slTpHolder.Type == CloseOrderType.SL)
                            PositionOperations.ModifyStopLoss((Position)selectedItems.First().DataObject, slTpHolder);
                        else
                            PositionOperations.ModifyTakeProfit((Position)selectedItems.First().DataObject, slTpHolder);
                    }
                };
                Application.Instance.Notifications.ShowConfirmation(
                    TradingPlatform.BusinessLayer.loc._($"Modify position #{positionForM.Id} {positionForM.Symbol} " +
                    $"{OrderType.GetSLTPComfirmMessage(request)} " +
                    $"for {positionForM.Account}? "),
                    messageBoxCallback,
                    MODIFY_CONFIRM
                );
            }
            catch (Exception ex)
            {
                // Exceptions thrown while the prompt is being prepared are logged here and not
                // rethrown. Code inside the callback runs later, after this try block has
                // finished.
                Core.Instance.Loggers.Log(ex);
            }
        }

        private void RemoveStopLoss(NativeMenuItem item)
        {
            // Works on the first selected position. Its StopLoss is read without a null test.
            var position = table.GetSelectedPositions().First();
            // The TP part of the prompt is empty when there is no take profit, otherwise for
            // example " TP price: 1.25".
            var tpinfo = position.TakeProfit == null ? "" : $" TP price: {position.TakeProfit.Price}";

            var positionSLType = "Remove SL";
            // The label becomes "Remove Tr.stop" instead of "Remove SL" when the stop's order type
            // has trailing-stop behavior. An unknown order type (null) keeps "Remove SL".
            var orderType = Core.Instance.GetOrderType(position.StopLoss.OrderTypeId, position.ConnectionId);
            if (orderType != null && orderType.Behavior == OrderTypeBehavior.TrailingStop)
                positionSLType = "Remove Tr.stop";

            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.RemoveStopLoss(position);
            };
            Application.Instance.Notifications.ShowConfirmation($"Modify position #{position.Id}, {positionSLType}{tpinfo}?", messageBoxCallback, MODIFY_CONFIRM);
        }

        private void RemoveTakeProfit(NativeMenuItem item)
        {
            var position = table.GetSelectedPositions().First();
            // The prompt shows the remaining stop: the trail offset in ticks for a trailing stop,
            // otherwise its price. It shows nothing when there is no stop, for example "Modify
            // position #7  Remove TP?".
            var sltpinfo = string.Empty;
            if (position.StopLoss != null)
            {
                var orderType = Core.Instance.GetOrderType(position.StopLoss.OrderTypeId, position.ConnectionId);
                if (orderType != null && orderType.Behavior == OrderTypeBehavior.TrailingStop)
                    sltpinfo = $" Tr.stop: {position.StopLoss.TrailOffset} ticks";
                else
                    sltpinfo = $" SL price: {position.StopLoss.Price}";
            }

            MessageBoxCallback messageBoxCallback = result =>
            {
                if (result == MessageBoxResult.Yes)
                    PositionOperations.RemoveTakeProfit(position);
            };
            Application.Instance.Notifications.ShowConfirmation($"Modify position #{position.Id} {sltpinfo} Remove TP?", messageBoxCallback,
                MODIFY_CONFIRM);
        }

        private void Table_SelectionChanged(object sender, EventArgs e)
        {
            //handled in OnShow
        }

        private void Table_MouseDown(object sender, TradingPlatform.BusinessLayer.Native.NativeMouseEventArgs e)
        {
            // All five conditions must hold: double-click actions are allowed, the click count is
            // above 1, something is selected, trading is not Offline, and the hit row index is 0
            // or more, so clicks outside the rows are skipped. This tests for not Offline, whereas
            // OnShowContextMenu requires Online.
            if (IsAllowDoubleClickAction && e.Clicks > 1 && table.SelectedItems.Count > 0 && Core.Instance.TradingStatus != TradingStatus.Offline && table.HitTest(e.Location).RowIndex >= 0)
            {
                // Opens the close screen for the first selected position, as the single-selection
                // Close item does.
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
                {
                    Name = "ClosePositionScreen",
                    Parameters = new PluginParameters("PARAMETER", table.GetSelectedPositions().First())
                });
            }
        }

        /// <summary>
        /// Recomputes every item's Enabled flag from the current state, so it must run right before
        /// the menu opens.
        /// </summary>
        public void OnShowContextMenu()
        {
            var positions = Core.Instance.Positions;
            var selectedPositions = table.GetSelectedPositions();

            // Every flag starts false. Any flag the Online block below does not set stays false,
            // and so its item is disabled.
            bool modify = false;
            bool modifybe = false;
            bool quicktpsl = false;
            bool closeposition = false;
            bool closeall = false;
            bool reverseall = false;
            bool reverseSymbol = false;
            bool reverseAccount = false;
            bool reverseItems = false;

            Position pos = null;

            // Nothing is enabled unless at least one position exists and trading is Online. With
            // an empty position list or any other status, every item is disabled.
            if (positions.Any() && Core.Instance.TradingStatus == TradingStatus.Online)
            {
                // Close all needs only existing positions and no selection.
                closeall = true;

                bool slAllowed = false;
                bool tpAllowed = false;
                var anypositions = selectedPositions.Any();
                var singlepos = selectedPositions.Count == 1;


                // Rules are checked only against the first selected position's account and symbol.
                // With no selection, SL, TP and the symbol and account reversals stay false.
                pos = selectedPositions.FirstOrDefault();
                if (pos is not null)
                {
                    slAllowed = Core.Instance.RulesManager.IsAllowed("Allow SL", pos.Account, pos.Symbol).Status == TradingOperationStatus.Ok;
                    tpAllowed = Core.Instance.RulesManager.IsAllowed("Allow TP", pos.Account, pos.Symbol).Status == TradingOperationStatus.Ok;
                    reverseSymbol = anypositions && IsAllowed.ReverseBySymbol(pos.Symbol);
                    reverseAccount = anypositions && IsAllowed.ReverseAllForAccount(pos.Account);
                }

                // Modify and Quick SL/TP need exactly one selected position and at least one of SL
                // or TP allowed. For example, two selected positions disable both even when SL is
                // allowed.
                quicktpsl = (slAllowed || tpAllowed) && singlepos;
                modify = (slAllowed || tpAllowed) && singlepos;
                closeposition = anypositions;
                // Breakeven availability is decided by PositionOperations from the table, apart
                // from the local flags.
                modifybe = PositionOperations.IsAllowedBreakeven(this.table);

                // Reverse for the selection needs a non-empty selection that IsAllowed accepts.
                // Reverse all ignores the selection.
                reverseItems = anypositions && IsAllowed.RevereseSelected(selectedPositions);
                reverseall = IsAllowed.ReverseAll();
            }

            modifyPositionMI.Enabled = modify;
            modifySLToBreakevenMI.Enabled = modifybe;
            quickSlTpParentMI.Enabled = quicktpsl;
            closePositionMI.Enabled = closeposition;
            // The by-symbol and for-account close items share the plain selection flag. No rule
            // check is made for them, unlike their reverse counterparts.
            closeAllBySymbolMI.Enabled = closeposition;
            closeAllForAccountMI.Enabled = closeposition;
            CloseAllMI.Enabled = closeall;
            // A parent is enabled when any of its children is, so a submenu stays reachable while
            // a single child is usable.
            closePositionParentMI.Enabled = closeposition | closeall;

            reverseMI.Enabled = reverseItems;
            reverseAllBySymbolMI.Enabled = reverseSymbol;
            reverseAllForAccountMI.Enabled = reverseAccount;
            reverseAllMI.Enabled = reverseall;
            reverseParentMI.Enabled = reverseItems | reverseSymbol | reverseAccount | reverseall;

            // The submenu is rebuilt only while it is enabled and a position exists. When it is
            // disabled it keeps the items from the last rebuild.
            if (quickSlTpParentMI.Enabled && pos != null)
            {
                quickSlTpParentMI.Items = QuickSlTpManager.GetMenuItems(QuickSlTpItemClick, RemoveStopLoss, RemoveTakeProfit, pos);
            }
        }
        #endregion
    }

}
