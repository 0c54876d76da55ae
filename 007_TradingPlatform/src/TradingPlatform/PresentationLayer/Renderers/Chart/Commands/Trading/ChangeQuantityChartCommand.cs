/*
 * Changes an order's quantity by a signed number of lot steps after confirmation. The modify
 * request is built and sent on a thread-pool task only when the user answers Yes. Enabled follows
 * the rules manager's ModifyOrder permission for the order's account, symbol and type.
 */
using TradingPlatform.PresentationLayer.Plugins;
using System.Threading.Tasks;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    internal class ChangeQuantityChartCommand : IChartCommand
    {
        private IOrder _order;
        private readonly int _offset;
        private readonly string _sendingSource;

        public ChangeQuantityChartCommand(IOrder order, int offset, string sendingSource)
        {
            _order = order;
            _offset = offset;
            _sendingSource = sendingSource;
        }

        public bool Visible => true;

        public bool Enabled => _order != null && Core.Instance.RulesManager
            .IsAllowed(CoreActionType.ModifyOrder, _order.Account, _order.Symbol, _order.OrderType).Status == TradingOperationStatus.Succeeded;

        public string VisualName => ResLocalizer.LocalizedResourceQuantity;
        
        public void Execute()
        {
            // The local copy keeps the order available to the callback after Dispose clears the
            // field.
            var order = _order;
            Application.Instance.Notifications.ShowConfirmation($"{ResLocalizer.LocalizedResourceCancelQuantity} {_offset}",
                a =>
                {
                    if (a != MessageBoxResult.Yes)
                    {
                        return;
                    }

                    Task.Run(() =>
                    {
                        // The new quantity is TotalQuantity plus LotStep times the offset; for
                        // example, 10 with a lot step of 0.5 and an offset of -2 gives 9. The
                        // result is not bounded here.
                        var parameters = new ModifyOrderRequestParameters(order) {OrderTypeId = order.OrderTypeId, Quantity = order.TotalQuantity + order.Symbol.LotStep * _offset};
                        parameters.SendingSource = _sendingSource;
                        Core.Instance.ModifyOrder(parameters);
                    });
                }, ResLocalizer.LocalizedResourceOrder);
        }
        public void Dispose() => _order = null;
    }
}
