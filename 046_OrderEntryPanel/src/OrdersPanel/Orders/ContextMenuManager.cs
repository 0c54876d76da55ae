/*
 * Builds and drives the right-click menu of an orders table. Initialize creates the menu items,
 * hooks the table's events and adds the items; OnShowContextMenu then sets which items are enabled
 * each time the menu opens, from the current selection, the trading status and the trading rules.
 * Each action reads the selected orders and asks for confirmation under one of three confirmation
 * keys. Only on Yes does it pass the work to OrdersOperations or Core.Instance.ModifyOrder.
 * Initialize must run before OnShowContextMenu, because the item fields are only assigned there.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OrdersPanel.Common;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Native;

namespace OrdersPanel.Orders
{
    /// <summary>
    /// Keeps the menu items as fields so that OnShowContextMenu can switch their Enabled state
    /// after they have been added to the table.
    /// </summary>
    public class ContextMenuManager : IContextMenuManager
    {
        private NativeMenuItem modifyOrderMI;
        private NativeMenuItem quickSlTpParenMI;
        private NativeMenuItem changeToMarketParentMI;
        private NativeMenuItem changeToMarketMI;
        private NativeMenuItem changeTomarketAllMI;
        private NativeMenuItem cancelOrderParenMI;
        private NativeMenuItem cancelOrderMI;
        private NativeMenuItem cancelBySymbolMI;
        private NativeMenuItem cancelForAccountMI;
        private NativeMenuItem cancelAllMI;
        private NativeMenuItem linkOCOMI;
        /// <summary>
        /// The table whose rows and selection feed every action; it is set once in the constructor.
        /// </summary>
        private readonly Table table;

        /// <summary>
        /// When true, a multi-click on a table row asks to cancel the first selected order;
        /// Table_MouseDown checks it.
        /// </summary>
        public bool IsAllowDoubleClickAction { get; set; }

        /// <summary>
        /// Keys passed as the last argument of ShowConfirmation. Modify, change-to-market and SL/TP
        /// prompts use MODIFY_CONFIRM, and every cancel prompt uses CANCEL_CONFIRM.
        /// </summary>
        private const string PLACE_CONFIRM = "ConfirmOrderPlacement";
        private const string MODIFY_CONFIRM = "ConfirmOrderPositionModification";
        private const string CANCEL_CONFIRM = "ConfirmOrderCancellation";

        public ContextMenuManager(Table table)
        {
            this.table = table;
        }

        /// <summary>
        /// Calling this twice would subscribe the handlers again and add a second set of items to
        /// the table's menu.
        /// </summary>
        public void Initialize()
        {
            table.SelectionChanged += Table_SelectionChanged;
            table.MouseDown += Table_MouseDown;

            cancelOrderMI = new NativeMenuItem
            {
                Text = loc._("Cancel"),
                Action = CancelOrder
            };

            modifyOrderMI = new NativeMenuItem
            {
                Text = loc._("Modify"),
                Action = ModifyOrder
            };

            // Has no action of its own; its submenu is rebuilt from QuickSlTpManager in
            // OnShowContextMenu whenever the item is enabled.
            quickSlTpParenMI = new NativeMenuItem
            {
                Text = loc._("Quick SL/TP"),
            };

            changeToMarketMI = new NativeMenuItem
            {
                Text = loc._("Change to Market"),
                Action = ChangeToMarket
            };

            changeTomarketAllMI = new NativeMenuItem
            {
                Text = loc._("Change to Market all"),
                Action = ChangeToMarketAll,
                Visible = false
            };

            // Groups the single and all-orders market conversions under one parent, which starts
            // hidden just like changeTomarketAllMI.
            changeToMarketParentMI = new NativeMenuItem
            {
                Text = loc._("Change to Market"),
                Visible = false,
                Items = new List<NativeMenuItem>
                {
                    changeToMarketMI,
                    new NativeMenuSeparator(),
                    changeTomarketAllMI
                },
            };

            cancelBySymbolMI = new NativeMenuItem
            {
                Text = loc._("Cancel all by selected symbol"),
                Action = CancelBySymbol,
                Visible = false
            };

            cancelForAccountMI = new NativeMenuItem
            {
                Text = loc._("Cancel all for selected account"),
                Action = CancelByAccount,
                Visible = false
            };

            cancelAllMI = new NativeMenuItem
            {
                Text = loc._("Cancel all"),
                Action = CancelAll,
                Visible = false
            };

            // The submenu holds the same cancelOrderMI instance that is also added at top level,
            // so setting its Enabled state affects both places.
            cancelOrderParenMI = new NativeMenuItem
            {
                Text = loc._("Cancel order"),
                Visible = false,
                Items = new List<NativeMenuItem>
                {
                    cancelOrderMI,
                    new NativeMenuSeparator(),
                    cancelBySymbolMI,
                    cancelForAccountMI,
                    cancelAllMI
                },
            };

            linkOCOMI = new NativeMenuItem
            {
                Text = loc._("Link OCO"),
                Action = LinkOCO,
            };

            // add menu items to the context menu
            table.ContextMenuItems.Add(cancelOrderMI);
            // Items appear in the menu in the order they are added here.
            table.ContextMenuItems.Add(modifyOrderMI);
            table.ContextMenuItems.Add(changeToMarketMI);
            table.ContextMenuItems.Add(quickSlTpParenMI);
            table.ContextMenuItems.Add(changeToMarketParentMI);
            table.ContextMenuItems.Add(cancelOrderParenMI);
            table.ContextMenuItems.Add(linkOCOMI);
        }

        /// <summary>
        /// Works only when exactly one order is selected, and the lookup runs on a background task.
        /// The command it sends opens either the order screen or the position screen, with the
        /// edited object passed as "PARAMETER".
        /// </summary>
        private void ModifyOrder(NativeMenuItem item)
        {
            Task.Run(() =>
            {
                var orders = this.table.GetSelectedItems<IOrder>();

                if (orders == null || orders.Count != 1)
                    return;

                // Without a PositionId the order itself is edited. Otherwise the position is
                // looked up by both connection and id, so equal ids on different connections are
                // kept apart.
                if (string.IsNullOrEmpty(orders[0].PositionId))
                {
                    // The marker joins a prefix and the order id, for example order 42 gives
                    // "modifyOrder 42".
                    var command = new ApplicationCommandOpenPlugin
                    {
                        Name = "ModifyOrderScreen",
                        Parameters = new PluginParameters("PARAMETER", orders[0]),
                        Marker = "modifyOrder " + ((ITradingObject)orders[0]).Id
                    };
                    Application.Instance.SendCommand(command);
                }
                else
                {
                    var position = Core.Instance.Positions.FirstOrDefault(x => x.ConnectionId == orders[0].ConnectionId && x.Id == orders[0].PositionId);

                    // If the position is no longer in Core's list, no screen opens.
                    if (position == null)
                        return;

                    var command = new ApplicationCommandOpenPlugin
                    {
                        Name = "ModifyPositionScreen",
                        Parameters = new PluginParameters("PARAMETER", position),
                        Marker = "modifyPosition " + position.Id
                    };
                    Application.Instance.SendCommand(command);
                }
            });
        }

        private void ChangeToMarket(NativeMenuItem item)
        {
            // The selection is captured now, so the orders converted are the ones the prompt names.
            var orders = this.table.GetSelectedItems<IOrder>();
            // The prompt text is built from the table, while the conversion on Yes uses the list
            // captured above.
            Application.Instance.Notifications.ShowConfirmation(
                OrdersConfirmations.GetChangeToMarkertConfirmation(this.table),
                delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                        OrdersOperations.ChangeOrdersToMarket(orders);
                },
                MODIFY_CONFIRM);
        }

        /// <summary>
        /// Converts every order in the table, selected or not. The list is read when Yes is chosen,
        /// not when the menu was opened.
        /// </summary>
        private void ChangeToMarketAll(NativeMenuItem item)
        {
            Application.Instance.Notifications.ShowConfirmation(
                "Are you sure you want to execute all orders at market price?",
                delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                        OrdersOperations.ChangeOrdersToMarket(this.table.GetItems<IOrder>());
                },
                MODIFY_CONFIRM);
        }

        private void CancelBySymbol(NativeMenuItem item)
        {
            // Uses the symbol of the first selected order. The item is enabled only when at least
            // one order is selected, because First throws on an empty selection.
            var symbol = this.table.GetSelectedItems<IOrder>().First().Symbol;

            // The symbol is captured before the prompt, so the local function acts on that value
            // even if the selection changes while the prompt is open.
            Application.Instance.Notifications.ShowConfirmation("Are you sure want to cancel orders by " + symbol.Name, YesNo, CANCEL_CONFIRM);

            void YesNo(MessageBoxResult result)
            {
                if (result == MessageBoxResult.Yes)
                    OrdersOperations.CancelOrdersBySymbol(symbol);
            }
        }

        private void CancelByAccount(NativeMenuItem item)
        {
            // Takes the account of the first selected order, with the same selection requirement
            // as CancelBySymbol; the prompt shows the account through its string form.
            var account = this.table.GetSelectedItems<IOrder>().First().Account;

            Application.Instance.Notifications.ShowConfirmation($"Are you sure want to cancel orders by {account}", YesNo, CANCEL_CONFIRM);

            void YesNo(MessageBoxResult result)
            {
                if (result == MessageBoxResult.Yes)
                    OrdersOperations.CancelOrdersByAccount(account);
            }
        }

        private void CancelAll(NativeMenuItem item)
        {
            // Cancels every order through OrdersOperations without reading the table at all.
            Application.Instance.Notifications.ShowConfirmation(
                OrdersConfirmations.GetCloselAllConfirmation(),
                delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                        OrdersOperations.CancelAllOrders();
                },
                CANCEL_CONFIRM);
        }

        /// <summary>
        /// The clicked item's Tag carries an SlTpHolder, and its Type decides whether it replaces
        /// the stop loss or the take profit. The other value keeps the order's current setting; for
        /// example, a holder of type SL gives StopLoss = holder and TakeProfit = order.TakeProfit.
        /// </summary>
        private void QuickSlTpItemClick(NativeMenuItem item)
        {
            var slTpHolder = item.Tag as SlTpHolder;

            if (slTpHolder == null)
                return;

            var overrideStopLoss = false;
            var overrideTakeProfit = false;

            if (slTpHolder != null && slTpHolder.Type == CloseOrderType.SL)
                overrideStopLoss = true;
            else if (slTpHolder != null && slTpHolder.Type == CloseOrderType.TP)
                overrideTakeProfit = true;

            // Reads the first selected row's DataObject directly. The submenu is enabled only when
            // exactly one order without a PositionId is selected.
            var order = (IOrder)table.SelectedItems.FirstOrDefault().DataObject;

            if (order == null)
                return;

            var orderType = order.OrderType;

            if (orderType == null)
                return;

            var modifyOrderParameters = new ModifyOrderRequestParameters(order)
            {
                StopLoss = overrideStopLoss ? slTpHolder : order.StopLoss,
                TakeProfit = overrideTakeProfit ? slTpHolder : order.TakeProfit
            };

            // The confirmation text comes from the order's type. Quantities are shown in lots if
            // the platform asks for that for this symbol type.
            Application.Instance.Notifications.ShowConfirmation(
                orderType.GetConfirmMessage(modifyOrderParameters,
                new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType) }),
                delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        // The modification is sent on a background task, so the prompt callback
                        // returns at once.
                        Task.Factory.StartNew(() => Core.Instance.ModifyOrder(modifyOrderParameters));
                    }
                },
                MODIFY_CONFIRM);
        }

        /// <summary>
        /// Sends a copy of the order's parameters with StopLoss cleared. The prompt describes the
        /// remaining SL/TP settings only when the order still has a take profit; for example, order
        /// 7 without a TP gives "Modify order #7, Remove SL ?".
        /// </summary>
        private void RemoveStopLoss(NativeMenuItem item)
        {
            var order = this.table.GetSelectedItems<IOrder>().FirstOrDefault();

            if (order == null)
                return;

            var modifyOrderParameters = new ModifyOrderRequestParameters(order)
            {
                StopLoss = null
            };

            var msg = order.TakeProfit == null ? string.Empty : OrderType.GetSLTPComfirmMessage(modifyOrderParameters);

            Application.Instance.Notifications.ShowConfirmation(
                $"Modify order #{order.Id}, Remove SL {msg}?",
                delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        Task.Factory.StartNew(() => Core.Instance.ModifyOrder(modifyOrderParameters));
                    }
                },
                MODIFY_CONFIRM);
        }

        /// <summary>
        /// Mirror of RemoveStopLoss. It clears TakeProfit and describes the remaining settings only
        /// when the order has a stop loss.
        /// </summary>
        private void RemoveTakeProfit(NativeMenuItem item)
        {
            var order = this.table.GetSelectedItems<IOrder>().FirstOrDefault();

            if (order == null)
                return;

            var modifyOrderParameters = new ModifyOrderRequestParameters(order)
            {
                TakeProfit = null
            };

            var msg = order.StopLoss == null ? string.Empty : OrderType.GetSLTPComfirmMessage(modifyOrderParameters);

            Application.Instance.Notifications.ShowConfirmation(
                $"Modify order #{order.Id}, {msg} Remove TP?",
                delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                    {
                        Task.Factory.StartNew(() => Core.Instance.ModifyOrder(modifyOrderParameters));
                    }
                },
                MODIFY_CONFIRM);
        }

        /// <summary>
        /// Passes the whole selection. CancelOrdersWithConfirmation chooses the prompt wording from
        /// how many orders there are.
        /// </summary>
        private void CancelOrder(NativeMenuItem item)
        {
            var selectedOrders = this.table.GetSelectedItems<IOrder>();
            CancelOrdersWithConfirmation(selectedOrders.ToArray());
        }

        /// <summary>
        /// Links the selected orders with no confirmation. OnShowContextMenu enables this only for
        /// two or more orders that qualify.
        /// </summary>
        private void LinkOCO(NativeMenuItem item)
        {
            OrdersOperations.LinkOCO(table.GetSelectedItems<IOrder>().ToList());
        }

        /// <summary>
        /// Subscribed in Initialize but does nothing, so the enabled states are worked out only
        /// when the menu opens.
        /// </summary>
        private void Table_SelectionChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// With an empty table or a read-only trading status, everything is disabled. Disabling
        /// cancelOrderParenMI also covers the children that this branch leaves untouched.
        /// </summary>
        public void OnShowContextMenu()
        {
            if (!this.table.RowsArray.Any() || Core.Instance.TradingStatus == TradingStatus.Read)
            {
                modifyOrderMI.Enabled = false;
                quickSlTpParenMI.Enabled = false;
                changeToMarketParentMI.Enabled = false;
                changeToMarketMI.Enabled = false;
                cancelOrderParenMI.Enabled = false;
                cancelOrderMI.Enabled = false;
                linkOCOMI.Enabled = false;
                return;
            }

            cancelOrderParenMI.Enabled = true;

            var selectedItems = this.table.GetSelectedItems<IOrder>();
            // True when at least one order is selected; it drives the three cancel entries.
            var n = selectedItems?.Count > 0;
            var isSlAllowed = false;
            var isTpAllowed = false;
            var firstOrder = selectedItems.FirstOrDefault();

            // The SL and TP rules are checked only when modifying the first order is allowed;
            // otherwise both stay false.
            if (firstOrder != null && Core.Instance.RulesManager.IsAllowed("Allow modify order", firstOrder.Account, firstOrder.Symbol, firstOrder.OrderType).Status == TradingOperationStatus.Allowed)
            {
                isSlAllowed = Core.Instance.RulesManager.IsAllowed("Allow SL", firstOrder.Account, firstOrder.Symbol, firstOrder.OrderType).Status == TradingOperationStatus.Allowed;
                isTpAllowed = Core.Instance.RulesManager.IsAllowed("Allow TP", firstOrder.Account, firstOrder.Symbol, firstOrder.OrderType).Status == TradingOperationStatus.Allowed;
            }

            // For example, one selected order without a PositionId, with SL allowed, enables Quick
            // SL/TP; two selected orders keep it disabled.
            quickSlTpParenMI.Enabled = (isSlAllowed || isTpAllowed) && selectedItems?.Count == 1 && string.IsNullOrEmpty(selectedItems[0].PositionId);

            if (quickSlTpParenMI.Enabled)
            {
                quickSlTpParenMI.Items = QuickSlTpManager.GetMenuItems(
                    QuickSlTpItemClick,
                    RemoveStopLoss,
                    RemoveTakeProfit,
                    selectedItems.FirstOrDefault()
                );
            }

            // Because the count check comes first, firstOrder is used only when exactly one order
            // is selected, so it cannot be null here.
            modifyOrderMI.Enabled = selectedItems?.Count == 1 &&
                Core.Instance.RulesManager.IsAllowed("Allow modify order", firstOrder.Account, firstOrder.Symbol, firstOrder.OrderType).Status == TradingOperationStatus.Allowed;
            cancelOrderMI.Enabled = n;
            cancelBySymbolMI.Enabled = n;
            cancelForAccountMI.Enabled = n;

            // Any makes this true if even one selected order qualifies. ChangeToMarket still
            // passes the whole selection.
            changeToMarketMI.Enabled = selectedItems.Any(x => string.IsNullOrEmpty(x.PositionId) && Core.Instance.RulesManager.IsAllowed("Allow change to market", x.Account, x.Symbol, x.OrderType).Status == TradingOperationStatus.Allowed);
            // All requires every selected order to qualify, and at least two must be selected.
            linkOCOMI.Enabled = selectedItems.Count > 1 && selectedItems.All(x => string.IsNullOrEmpty(x.PositionId) && Core.Instance.RulesManager.IsAllowed("Allow Link OCO", x.Account, x.Symbol, x.OrderType).Status == TradingOperationStatus.Allowed);
        }

        /// <summary>
        /// The click count, selection and trading status are checked before the hit test, so single
        /// clicks skip it. A negative row index from the hit test is treated as a miss.
        /// </summary>
        private void Table_MouseDown(object sender, NativeMouseEventArgs e)
        {
            if (IsAllowDoubleClickAction && e.Clicks > 1 && this.table.SelectedItems.Count > 0 && Core.Instance.TradingStatus != TradingStatus.Read)
            {
                var location = e.Location;
                var tableHitTest = table.HitTest(location);

                if (tableHitTest.RowIndex >= 0)
                    CancelOrdersWithConfirmation(this.table.GetSelectedItems<IOrder>().First());
            }
        }

        /// <summary>
        /// One order gets a message built by its order type; several get localized text with the
        /// count appended, for example three orders end with "[3]". Exceptions while building or
        /// showing the prompt are logged and swallowed. The Yes callback runs later, outside this
        /// try.
        /// </summary>
        private void CancelOrdersWithConfirmation(params IOrder[] selectedOrders)
        {
            try
            {
                string message;

                if (selectedOrders.Length == 1)
                {
                    var order = selectedOrders.Single();
                    message = order.OrderType.GetCancelConfirmMessage(new CancelOrderRequestParameters { Order = order as Order }, new FormatSettings { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType) });
                }
                else
                    message = $"{loc._("Are you sure want to cancel selected orders")} [{selectedOrders.Length}]";

                Application.Instance.Notifications.ShowConfirmation(
                message,
                delegate (MessageBoxResult result)
                {
                    if (result == MessageBoxResult.Yes)
                        OrdersOperations.CancelSelectedOrders(selectedOrders.ToList());
                },
                CANCEL_CONFIRM);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
