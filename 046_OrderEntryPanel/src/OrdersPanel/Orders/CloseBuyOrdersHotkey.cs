/*
 * Keyboard hotkeys for the orders panel that cancel many orders at once, plus static builders of
 * confirmation texts. Each hotkey filters the orders by side, order behavior, time in force or the
 * selected symbol. Every Action first checks that the sender is an OrdersPanel, then starts a
 * CancelOrders call from the platform's advanced trading operations on a background task and does
 * not wait for it. OrdersConfirmations supplies the prompt texts that OrdersHotButtonsDescription
 * attaches to its hot buttons.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using System.Threading.Tasks;

namespace OrdersPanel.Orders
{
    public class CloseBuyOrdersHotkey : Hotkey
    {
        /// <summary>
        /// Identifier handed to HotkeyInformation together with the localized label.
        /// </summary>
        private const string ID = "CLOSE_BUY_ORDERS_HOTKEY";

        /// <summary>
        /// NativeKey.None with no modifiers means no default key combination is bound here.
        /// </summary>
        public CloseBuyOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel buy"), ID))
        {
        }

        public override void Action(object sender)
        {
            // A hotkey fired from anything other than an orders panel does nothing.
            if (!(sender is OrdersPanel))
                return;

            // StartNew runs the cancel on a pool thread and the task is discarded, so its result
            // and any exception are not observed here. The text argument names this hotkey as the
            // request's origin.
            _ = Task<AdvancedTradingOperationResult>.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Side.Buy, "Orders Panel Cancel buy orders hotkey"));
        }
    }

    public class CloseSellOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_SELL_ORDERS_HOTKEY";

        public CloseSellOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel sell"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel))
                return;

            _ = Task<AdvancedTradingOperationResult>.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(Side.Sell, "Orders Panel Cancel sell orders hotkey"));
        }
    }

    public class CloseLimitsOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_LIMITS_ORDERS_HOTKEY";

        public CloseLimitsOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel Limits"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel))
                return;

            // This overload filters by order type behavior (Limit here) rather than by side.
            _ = Task<AdvancedTradingOperationResult>.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(OrderTypeBehavior.Limit, "Orders Panel Cancel limits orders hotkey"));
        }
    }

    public class CloseStopsOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_STOPS_ORDERS_HOTKEY";

        public CloseStopsOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel Stops"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel))
                return;

            _ = Task<AdvancedTradingOperationResult>.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(OrderTypeBehavior.Stop, "Orders Panel Cancel stops orders hotkey"));
        }
    }

    public class CloseDaysOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_DAYS_ORDERS_HOTKEY";

        public CloseDaysOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel Days"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel))
                return;

            // This overload filters by time in force, here Day.
            _ = Task<AdvancedTradingOperationResult>.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(TimeInForce.Day, "Orders Panel Cancel days orders hotkey"));
        }
    }

    public class CloseGTCsOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_GTC_ORDERS_HOTKEY";

        public CloseGTCsOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel GTCs"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel))
                return;

            _ = Task<AdvancedTradingOperationResult>.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(TimeInForce.GTC, "Orders Panel Cancel GTCs orders hotkey"));
        }
    }

    public class CloseSymbolOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_SYMBOL_ORDERS_HOTKEY";

        public CloseSymbolOrdersHotkey() : base(new HotkeyInformation(NativeKey.None, NativeModifierKeys.None, loc.key("Cancel"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel ordersPanel))
                return;

            // Only the first selected order's symbol is used. With orders on two symbols selected,
            // only the first one's symbol is cancelled. The result is null if SelectedOrders is
            // null, empty, or its first entry is null.
            var symbol = ordersPanel.SelectedOrders?.FirstOrDefault()?.Symbol;
            // Without a selected order there is no symbol, so no cancel request is started.
            if (symbol == null)
                return;

            _ = Task<AdvancedTradingOperationResult>.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(symbol, "Orders Panel Cancel cancel orders hotkey"));
        }
    }

    /// <summary>
    /// Static texts shown as prompts before the hot button actions run.
    /// </summary>
    internal class OrdersConfirmations
    {
        public static string GetCloselAllConfirmation()
        {
            return "Are you sure want to cancel all orders?";
        }

        public static string GetCancelBuyConfirmation()
        {
            return "Are you sure want to cancel all buy orders?";
        }

        public static string GetCancelSellConfirmation()
        {
            return "Are you sure want to cancel all sell orders?";
        }

        public static string GetCancelLimitsConfirmation()
        {
            return "Are you sure want to cancel all limit orders?";
        }

        public static string GetCancelStopConfirmation()
        {
            return "Are you sure want to cancel all stop orders?";
        }

        public static string GetCancelDaysConfirmation()
        {
            // Format() renders the time in force as the platform displays it, so the prompt
            // matches the table's values.
            return "Are you sure want to cancel all orders with TIF " + TimeInForce.Day.Format() + "?";
        }

        public static string GetCancelGTCsConfirmation()
        {
            return "Are you sure want to cancel all orders with TIF " + TimeInForce.GTC.Format() + "?";
        }

        /// <summary>
        /// A single selected order gets a detailed prompt, and any other count gets a generic one.
        /// </summary>
        public static string GetCancelSelectedConfirmation(TradingPlatform.PresentationLayer.Renderers.Table.Table table)
        {
            var orders = table.GetSelectedItems<IOrder>();
            // If three orders are selected, the result is "Are you sure want to cancel selected
            // [3] orders?". An empty selection also takes the generic branch, showing [0].
            if (orders.Count == 1)
            {
                var order = orders[0];
                // `as Order` yields null if the selected IOrder is not an Order instance.
                var cancelParameters = new CancelOrderRequestParameters
                {
                    Order = order as Order
                };

                // The quantity in the prompt is shown in lots or units according to the symbol
                // type, as the application displays it.
                var displayInLots = TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType);
                return order.OrderType.GetCancelConfirmMessage(cancelParameters, new TradingPlatform.BusinessLayer.FormatSettings { DisplayQuantityInLots = displayInLots });
            }
            return $"Are you sure want to cancel selected [{orders.Count}] orders?";
        }

        public static string GetCancelByAccAndSymbolConfirmation()
        {
            return "Are you sure want to cancel all selected orders by group of symbol + account?";
        }

        public static string GetChangeToMarkertConfirmation(TradingPlatform.PresentationLayer.Renderers.Table.Table table)
        {
            // At least one order must be selected, because First() throws on an empty selection.
            // Only the first selected order is described even when more are selected.
            var order = table.GetSelectedItems<IOrder>().First();

            // Parameters are built from the existing order, so the prompt describes that order's
            // current settings.
            var orderRequestParameters = new PlaceOrderRequestParameters(order);

            var formatSettings = new TradingPlatform.BusinessLayer.FormatSettings
            {
                DisplayQuantityInLots = TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType)
            };

            return "Are you sure want change to market " + order.OrderType.GetConfirmMessage(orderRequestParameters, formatSettings);
        }
    }
}
