/*
 * Static helpers turn orders-panel actions into platform trading requests, tagging every request
 * with the same sending source. Each public operation that sends requests or opens a screen does
 * its work inside Task.Run, so the caller returns before anything reaches the platform.
 * Selection-based operations take orders from a list or a Table, while bulk cancels hand filtering
 * by symbol, account, side, order type behavior or time in force to AdvancedTradingOperations. No
 * state is shared apart from the constant source string.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Orders
{
    /// <summary>
    /// Provides helper operations for orders
    /// </summary>
    public static class OrdersOperations
    {
        /// <summary>
        /// Passed as SendingSource on every modify, cancel and bulk-cancel request, so they all
        /// report the same origin.
        /// </summary>
        private const string ORDERS_PANEL_SENDING_SOURCE = "Orders Panel";

        /// <summary>
        ///  Executing Change orders to market
        /// </summary>
        public static void ChangeOrdersToMarket(List<IOrder> orders)
        {
            Core.Instance.Loggers.Log("Order Operation: Change order to Market");

            // The list is enumerated later on a pool thread, so changing it after the call can
            // make the foreach throw InvalidOperationException.
            Task.Run(() =>
            {
                foreach (var order in orders)
                {
                    // A refused order is skipped and the loop moves on, so one refusal does not
                    // stop the remaining orders from being changed.
                    if (Core.Instance.RulesManager.IsAllowed("Allow change to market", order.Account, order.Symbol, order.OrderType) is var marketChangeRuleResult && marketChangeRuleResult.Status == TradingOperationStatus.Refused)
                        continue;

                    // Takes the first market-behavior type on the order's own connection; a
                    // connection with none leaves that order untouched.
                    var marketOrderType = Core.Instance.OrderTypes.FirstOrDefault(x => x.ConnectionId == order.ConnectionId && x.Behavior == OrderTypeBehavior.Market);
                    if (marketOrderType == null)
                        continue;

                    // Buy orders get the ask and sell orders get the bid, the side of the quote
                    // each would trade against.
                    var marketPrice = order.Side == Side.Buy ? order.Symbol.Ask : order.Symbol.Bid;
                    // Starts from the existing order and overrides only price, order type and
                    // sending source.
                    var request = new ModifyOrderRequestParameters(order)
                    {
                        Price = marketPrice,
                        OrderTypeId = marketOrderType.Id,
                        SendingSource = ORDERS_PANEL_SENDING_SOURCE
                    };

                    // Requests go out one at a time in list order, and the result of each call is
                    // not checked here.
                    Core.Instance.ModifyOrder(request);
                }
            });
        }



        public static void CancelSelectedOrders(List<IOrder> orders)
        {
            Core.Instance.Loggers.Log("Order Operation: Cancel selected orders");

            // Cancels run in list order on one background task; an empty list sends nothing.
            Task.Run(() => orders.ForEach(o => Core.Instance.CancelOrder(new CancelOrderRequestParameters() { Order = o as Order, SendingSource = ORDERS_PANEL_SENDING_SOURCE })));
        }

        public static void CancelSelectedOrders(Table table)
        {
            // The selection is read on the calling thread, before the background work starts.
            CancelSelectedOrders(table.GetSelectedItems<IOrder>());
        }

        /// <summary>
        /// This and the following bulk cancels differ only in the filter passed to CancelOrders,
        /// and each runs on its own task.
        /// </summary>
        public static void CancelOrdersBySymbol(Symbol symbol)
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelOrdersByAccount(Account account)
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(account, ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelAllOrders()
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelBuy()
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Side.Buy, ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelSell()
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Side.Sell, ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelLimits()
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(OrderTypeBehavior.Limit, ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelStops()
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(OrderTypeBehavior.Stop, ORDERS_PANEL_SENDING_SOURCE));
        }
        public static void CancelDays()
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(TimeInForce.Day, ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelGTCs()
        {
            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(TimeInForce.GTC, ORDERS_PANEL_SENDING_SOURCE));
        }

        public static void CancelBySelectedSymbol(Table table)
        {
            // Only the first selected order's symbol is used; the null-conditional chain makes a
            // null or empty selection return without cancelling.
            var symbol = table.GetSelectedItems<IOrder>()?.FirstOrDefault()?.Symbol;

            if (symbol == null)
                return;

            Task.Run(() => Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, ORDERS_PANEL_SENDING_SOURCE));
        }



        public static void ModifyOrder(Table table)
        {
            Task.Run(() =>
            {
                // Unlike CancelSelectedOrders, the selection is read inside the task, when it runs
                // rather than when the method is called.
                var orders = table.GetSelectedItems<IOrder>();

                // ReSharper disable once AssignNullToNotNullAttribute
                if (orders == null || orders.Count != 1)
                    return;

                // Reaching here means exactly one order is selected, because zero or several
                // selected orders return early.
                var targetOrder = orders[0];

                // An order without a PositionId is edited directly; the marker carries the order
                // id so each order gets its own marker.
                if (string.IsNullOrEmpty(targetOrder.PositionId))
                {
                    Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                    {
                        Name = "ModifyOrderScreen",
                        Parameters = new PluginParameters("PARAMETER", targetOrder),
                        Marker = "modifyOrder " + targetOrder.Id
                    });
                    return;
                }

                // Both connection and position id must match the order's for the position to be
                // found.
                var position = Core.Instance.Positions.FirstOrDefault(x => x.ConnectionId == targetOrder.ConnectionId && x.Id == targetOrder.PositionId);

                // An order whose position is no longer listed opens no screen at all.
                if (position == null)
                    return;

                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "ModifyPositionScreen",
                    Parameters = new PluginParameters("PARAMETER", position),
                    Marker = "modifyPosition " + position.Id
                });
            });
        }

        public static void LinkOCO(List<IOrder> orders)
        {
            Task.Run(() =>
            {
                // An empty list sends no request.
                if (orders.Any() is false)
                    return;

                // All orders go in a single request routed through the first order's connection.
                Core.Instance.SendCustomRequest(orders.First().ConnectionId, new LinkOCORequestParameters() { OrdersToLink = orders });
            });
        }

    }
}
