using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using System.Threading.Tasks;

namespace OrdersPanel.Orders
{
    public class CloseSelectedOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_SELECTED_ORDERS_HOTKEY";

        public CloseSelectedOrdersHotkey() : base(new HotkeyInformation(NativeKey.F, NativeModifierKeys.Ctrl, loc.key("Cancel selected orders"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel ordersPanel))
                return;

            // The selection is read inside the task, so it reflects the panel when the task runs,
            // not strictly when the key was pressed.
            _ = Task.Factory.StartNew(() =>
              {
                  var selectedOrders = ordersPanel.SelectedOrders;
                  foreach (var order in selectedOrders)
                  {
                      var cancelParameters = new CancelOrderRequestParameters
                      {
                          Order = order as Order,
                          SendingSource = "Orders Panel Cancel selected order hotkey"
                      };
                      // Each order is cancelled by its own request, and the returned results are
                      // discarded, so one failure does not stop the rest.
                      _ = Core.Instance.CancelOrder(cancelParameters);
                  }
              });
        }
    }

    public class CloseAllOrdersHotkey : Hotkey
    {
        private const string ID = "CLOSE_ALL_ORDERS_HOTKEY";

        public CloseAllOrdersHotkey() : base(new HotkeyInformation(NativeKey.G, NativeModifierKeys.Ctrl, loc.key("Cancel all orders"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel))
                return;

            _ = Task.Factory.StartNew(() =>
             {
            // The orders come from the core's full list (orders and local orders), not from the
            // panel's rows.
            var orders = Core.Instance.GetOrdersAndLocalOrders();
                 foreach (var order in orders)
                 {
                     var cancelOrderRequestParameters = new CancelOrderRequestParameters
                     {
                         Order = order as Order,
                         SendingSource = "Orders Panel Cancel all orders hotkey"
                     };
                     _ = Core.Instance.CancelOrder(cancelOrderRequestParameters);
                 }
             });
        }
    }

    public class ModifyOrderHotkey : Hotkey
    {
        private const string ID = "MODIFY_ORDER_HOTKEY";

        public ModifyOrderHotkey() : base(new HotkeyInformation(NativeKey.H, NativeModifierKeys.Ctrl, loc.key("Modify order"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel ordersPanel)) return;
            var ordersList = ordersPanel.SelectedOrders;
            // Modify only acts when exactly one order is selected. Zero or several selections are
            // ignored.
            if (ordersList == null || ordersList.Count != 1) return;

            var order = ordersList[0];

            // An order without a PositionId is edited on the order screen. Otherwise its position
            // is looked up and edited on the position screen.
            if (string.IsNullOrEmpty(order.PositionId))
            {
                ApplicationCommandOpenPlugin command = new()
                {
                    Name = "ModifyOrderScreen",
                    Parameters = new PluginParameters("PARAMETER", order),
                    Marker = "modifyOrder " + order.Id
                };
                Application.Instance.SendCommand(command);
                return;
            }

            // The position must match both the order's connection and its PositionId.
            var position = Core.Instance.Positions.FirstOrDefault(x => x.ConnectionId == order.ConnectionId && x.Id == order.PositionId);
            // If no matching position is loaded, nothing opens.
            if (position == null) return;

            {
                ApplicationCommandOpenPlugin command = new()
                {
                    Name = "ModifyPositionScreen",
                    Parameters = new PluginParameters("PARAMETER", position),
                    Marker = "modifyPosition " + position.Id
                };
                Application.Instance.SendCommand(command);
            }

        }
    }
    public class ChangeToMarketHotkey : Hotkey
    {
        private const string ID = "CHANGE_TO_MARKET_ORDER_HOTKEY";

        public ChangeToMarketHotkey() : base(new HotkeyInformation(NativeKey.I, NativeModifierKeys.Ctrl, loc.key("Change to market"), ID))
        {
        }

        public override void Action(object sender)
        {
            if (!(sender is OrdersPanel ordersPanel)) return;

            var orders = ordersPanel.SelectedOrders;
            // Only null is rejected here; an empty list is passed on to ChangeOrdersToMarket.
            if (orders == null) return;

            OrdersOperations.ChangeOrdersToMarket(orders);
        }
    }
}
