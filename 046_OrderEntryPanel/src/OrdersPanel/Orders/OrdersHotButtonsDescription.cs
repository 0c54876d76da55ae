/*
 * Defines the hot buttons above the orders table and recomputes which of them are enabled from the
 * table's rows and selection. The constructor fills a dictionary keyed by button ID. Each entry
 * pairs its labels with an optional confirmation builder from OrdersConfirmations and an action
 * from OrdersOperations, and most of these lambdas capture the table so they read its selection
 * when invoked. UpdateHotButtons runs the base update first, then disables everything while
 * trading is disabled. Otherwise it derives each button's Enabled flag from the selected orders
 * and from a scan of all orders.
 */
using OrdersPanel.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Orders
{
    public class OrdersHotButtonsDescription : HotButtonsDescription
    {
        /// <summary>
        /// The keys equal each entry's ID, and UpdateHotButtons indexes by these literal keys, so
        /// renaming an entry means changing both places.
        /// </summary>
        public override Dictionary<string, HotButtonDescription> HotButtons { get { return hotButtons; } }

        /// <summary>
        /// Shared by the confirmation builders, the actions and UpdateHotButtons. When it is null,
        /// UpdateHotButtons leaves every flag false.
        /// </summary>
        private readonly Table table;

        private readonly Dictionary<string, HotButtonDescription> hotButtons;
        public OrdersHotButtonsDescription(Table table)
        {
            this.table = table;
            // Every entry starts disabled until UpdateHotButtons runs. Five entries start visible:
            // cancelAll, cancelLimits, cancelStops, cancelSelected and changeToMarket. modifyOrder
            // is the only entry without a BuildConfirmation.
            hotButtons = new Dictionary<string, HotButtonDescription>
            {
                {"cancelAll",new HotButtonDescription()
                    {
                        ID="cancelAll",
                        Text=loc.key("Cancel all"),
                        ToolTip= loc.key("Cancel all orders"),
                        Enabled=false,
                        Visible=true,
                        BuildConfirmation=()=>OrdersConfirmations.GetCloselAllConfirmation(),
                        Action=OrdersOperations.CancelAllOrders
                    }
                },

                {"cancelBuy",new HotButtonDescription()
                    {
                        ID="cancelBuy",
                        Text=loc.key("Cancel buy"),
                        ToolTip= loc.key("Cancel buy orders"),
                        Enabled=false,
                        Visible=false,
                        BuildConfirmation=()=> OrdersConfirmations.GetCancelBuyConfirmation(),
                        Action=()=> OrdersOperations.CancelBuy()
                    }
                },
                {"cancelSell",new HotButtonDescription()
                    {
                        ID="cancelSell",
                        Text=loc.key("Cancel sell"),
                        ToolTip= loc.key("Cancel sell orders"),
                        Enabled=false,
                        Visible=false,
                        BuildConfirmation = () => OrdersConfirmations.GetCancelSellConfirmation(),
                        Action = () => OrdersOperations.CancelSell()
                    }
                },
                {"cancelLimits",new HotButtonDescription()
                    {
                        ID="cancelLimits",
                        Text=loc.key("Cancel Limits"),
                        ToolTip= loc.key("Cancel Limit orders"),
                        Enabled=false,
                        Visible=true,
                        BuildConfirmation=()=>OrdersConfirmations.GetCancelLimitsConfirmation(),
                        Action=()=> OrdersOperations.CancelLimits()
                    }
                },
                {"cancelStops",new HotButtonDescription()
                    {
                        ID="cancelStops",
                        Text=loc.key("Cancel Stops"),
                        ToolTip= loc.key("Cancel Stop orders"),
                        Enabled=false,
                        Visible=true,
                        BuildConfirmation=()=>OrdersConfirmations.GetCancelStopConfirmation(),
                        Action=()=>      OrdersOperations.CancelStops()
                    }
                },
                {"cancelDays",new HotButtonDescription()
                    {
                        ID="cancelDays",
                        Text=loc.key("Cancel Days"),
                        ToolTip= loc.key("Cancel Day orders"),
                        Enabled=false,
                        Visible=false,
                        BuildConfirmation=()=>OrdersConfirmations.GetCancelDaysConfirmation(),
                        Action=()=>   OrdersOperations.CancelDays()
                    }
                },
                {"cancelGTCs",new HotButtonDescription()
                    {
                        ID="cancelGTCs",
                        Text=loc.key("Cancel GTCs"),
                        ToolTip= loc.key("Cancel GTC orders"),
                        Enabled=false,
                        Visible=false,
                        BuildConfirmation=()=>OrdersConfirmations.GetCancelGTCsConfirmation(),
                        Action=()=>               OrdersOperations.CancelGTCs()
                    }
                },
                {"cancelSelected",new HotButtonDescription()
                    {
                        ID="cancelSelected",
                        Text=loc.key("Cancel selected"),
                        ToolTip= loc.key("Cancel selected orders"),
                        Enabled=false,
                        Visible=true,
                        BuildConfirmation=()=>OrdersConfirmations.GetCancelSelectedConfirmation(table),
                        Action=()=> OrdersOperations.CancelSelectedOrders(table)
                    }
                },
                {"cancel",new HotButtonDescription()
                    {
                        ID="cancel",
                        Text=loc.key("Cancel"),
                        ToolTip= loc.key("Cancel all orders by selected (symbol + account)"),
                        Enabled=false,
                        Visible=false,
                        BuildConfirmation=()=>   OrdersConfirmations.GetCancelByAccAndSymbolConfirmation(),
                        Action=()=> OrdersOperations.CancelBySelectedSymbol(table)
                    }
                },
                {"modifyOrder",new HotButtonDescription()
                    {
                        ID="modifyOrder",
                        Text=loc.key("Modify order"),
                        ToolTip= loc.key("Modify selected order"),
                        Enabled=false,
                        Visible=false,
                        Action=()=>  OrdersOperations.ModifyOrder(table)
                    }
                },
                  {"changeToMarket",new HotButtonDescription()
                    {
                        ID="changeToMarket",
                        Text=loc.key("Change to Market"),
                        ToolTip= loc.key("Modify selected orders type to Market"),
                        Enabled=false,
                        Visible=true,
                        BuildConfirmation=()=>  OrdersConfirmations.GetChangeToMarkertConfirmation(table),
                        Action=()=>   OrdersOperations.ChangeOrdersToMarket(table.GetSelectedItems<IOrder>())
                    }
                }
            };

        }
        public override void UpdateHotButtons()
        {
            // The base update runs first, so the Enabled values set below take precedence over it.
            base.UpdateHotButtons();

            // All flags start false, so any branch that does not set a flag leaves its button
            // disabled.
            var isExistOrders = false;
            var isExistOrdersBuy = false;
            var isExistOrdersSell = false;
            var isExistStopOrders = false;
            var isExistLimitsOrders = false;
            var isExistDaysOrders = false;
            var isExistGTCOrders = false;
            var selectedOrderCancel = false;
            var modifyOrderButtonEnabled = false;
            var isExistSelectedSymbolAndAccount = false;
            var changeToMarketEnabled = false;
            // Any exception is swallowed by the empty catch. Assignments already made stay in
            // effect, and later buttons keep their previous state.
            try
            {
                if (table != null)
                {
                    // With trading disabled, every button, hidden or not, is disabled. The method
                    // returns before the cancel button's Info is refreshed.
                    if (Core.Instance.TradingStatus == TradingStatus.TradingDisabled)
                    {
                        SetButtonsEnability(false);
                        return;
                    }
                    var selectedItems = table.GetSelectedItems<IOrder>();
                    // The modify rule is checked only for the first selected order. Change to
                    // market is enabled if any selected order has no PositionId and passes its
                    // rule. For example, one position-bound order plus one standalone allowed
                    // order enables it.
                    if (selectedItems.Count > 0)
                    {
                        var selectedOrder = selectedItems.First();

                        isExistSelectedSymbolAndAccount = true;
                        selectedOrderCancel = true;
                        modifyOrderButtonEnabled = Core.Instance.RulesManager.IsAllowed("Allow modify order", selectedOrder.Account, selectedOrder.Symbol, selectedOrder.OrderType).Status == TradingOperationStatus.Allow;
                        changeToMarketEnabled = selectedItems.Any(x => string.IsNullOrEmpty(x.PositionId) && Core.Instance.RulesManager.IsAllowed("Allow change to market", x.Account, x.Symbol, x.OrderType).Status == TradingOperationStatus.Allow);
                        isExistSelectedSymbolAndAccount = true;
                        // Info gets the first selected order's symbol name, shown with the
                        // symbol-and-account cancel button.
                        hotButtons["cancel"].Info = GetSelectedSymbol();
                    }
                    else
                    {
                        isExistSelectedSymbolAndAccount = false;
                        selectedOrderCancel = false;
                        modifyOrderButtonEnabled = false;
                        changeToMarketEnabled = false;
                        isExistSelectedSymbolAndAccount = false;
                        // With no selection, GetSelectedSymbol returns null, which clears the Info
                        // text.
                        hotButtons["cancel"].Info = GetSelectedSymbol();
                    }

                    // The table is empty, so no bulk cancel button can apply.
                    if (!table.RowsArray.Any())
                    {
                        isExistOrders = false;
                        isExistOrdersBuy = false;
                        isExistOrdersSell = false;

                        isExistStopOrders = false;
                        isExistLimitsOrders = false;
                        isExistDaysOrders = false;
                        isExistGTCOrders = false;
                    }
                    else
                    {
                        // The scan covers every order item in the table, not only the selected
                        // ones.
                        var orders = table.GetItems<IOrder>();
                        isExistOrders = orders.Count > 0;
                        for (int i = 0; i < orders.Count; i++)
                        {
                            // The loop stops early once all six kinds have been found, since no
                            // further order can change a flag.
                            if (isExistOrdersBuy && isExistOrdersSell && isExistStopOrders && isExistLimitsOrders && isExistDaysOrders && isExistGTCOrders)
                                break;
                            var order = orders[i];
                            if (order != null)
                            {
                                // Orders without an OrderType are skipped completely, so they also
                                // do not count toward side or time-in-force flags.
                                if (order.OrderType != null)
                                {
                                    if (!isExistOrdersBuy && order.Side == Side.Buy)
                                        isExistOrdersBuy = true;

                                    if (!isExistOrdersSell && order.Side == Side.Sell)
                                        isExistOrdersSell = true;

                                    if (!isExistStopOrders && order.OrderType.Behavior == OrderTypeBehavior.Stop)
                                        isExistStopOrders = true;

                                    if (!isExistLimitsOrders && order.OrderType.Behavior == OrderTypeBehavior.Limit)
                                        isExistLimitsOrders = true;

                                    if (!isExistDaysOrders && order.TimeInForce == TimeInForce.Day)
                                        isExistDaysOrders = true;

                                    if (!isExistGTCOrders && order.TimeInForce == TimeInForce.GTC)
                                        isExistGTCOrders = true;
                                }
                            }
                        }
                    }
                }
                // These assignments also run when the table is null, leaving every button
                // disabled.
                hotButtons["cancelAll"].Enabled = isExistOrders;
                hotButtons["cancelBuy"].Enabled = isExistOrdersBuy;
                hotButtons["cancelSell"].Enabled = isExistOrdersSell;
                hotButtons["cancelStops"].Enabled = isExistStopOrders;
                hotButtons["cancelAll"].Enabled = isExistOrders;

                hotButtons["cancelLimits"].Enabled = isExistLimitsOrders;
                hotButtons["cancelDays"].Enabled = isExistDaysOrders;
                hotButtons["cancelGTCs"].Enabled = isExistGTCOrders;
                hotButtons["cancelSelected"].Enabled = selectedOrderCancel;
                hotButtons["modifyOrder"].Enabled = modifyOrderButtonEnabled;
                hotButtons["changeToMarket"].Enabled = changeToMarketEnabled;
                hotButtons["cancel"].Enabled = isExistSelectedSymbolAndAccount;
            }
            catch { }
        }

        /// <summary>
        /// Applies to every entry, including hidden ones.
        /// </summary>
        private void SetButtonsEnability(bool enabled)
        {
            foreach (var key in hotButtons)
            {
                key.Value.Enabled = enabled;
            }
        }

        /// <summary>
        /// Returns null when no order is selected.
        /// </summary>
        private string GetSelectedSymbol()
        {
            var selected = table.GetSelectedItems<IOrder>().FirstOrDefault();
            return selected?.Symbol.Name;
        }
    }
}
