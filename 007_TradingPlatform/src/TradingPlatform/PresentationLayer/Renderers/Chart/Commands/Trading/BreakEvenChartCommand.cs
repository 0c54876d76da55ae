/*
 * Shifts a working order's prices by a fixed number of ticks after the user confirms. Execute
 * shows a confirmation, and on Yes a thread-pool task builds modify parameters from the order. The
 * task moves Price, TriggerPrice or both, depending on the order type's behaviour, and sends the
 * request through Core. Enabled asks the rules manager about the CancelBreakEven action for the
 * order's account, symbol and type.
 */
using TradingPlatform.PresentationLayer.Plugins;
using System.Threading.Tasks;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    internal class BreakEvenChartCommand : IChartCommand
    {
        private IOrder _order;
        private readonly int _offset;
        private readonly string _sendingSource;

        public BreakEvenChartCommand(IOrder order, int offset, string sendingSource)
        {
            _order = order;
            _offset = offset;
            _sendingSource = sendingSource;
        }

        public bool Visible => true;

        public bool Enabled => _order != null && Core.Instance.RulesManager
            .IsAllowed(CoreActionType.CancelBreakEven, _order.Account, _order.Symbol, _order.OrderType).Status == TradingOperationStatus.Succeeded;

        public string VisualName => ResLocalizer.LocalizedResourceSlBreakeven;
        
        public void Execute()
        {
            // The order is copied into a local so the deferred callback and task still have it if
            // Dispose clears the field before the user answers.
            var order = _order;
            Application.Instance.Notifications.ShowConfirmation($"{ResLocalizer.LocalizedResourceCancelBreakeven} {_offset}",
                a =>
                {
                    if (a != MessageBoxResult.Yes)
                    {
                        return;
                    }

                    Task.Run(() =>
                    {
                        // OrderTypeId is copied explicitly, so the request keeps the order's type
                        // and only price fields change below.
                        var parameters = new ModifyOrderRequestParameters(order) {OrderTypeId = order.OrderTypeId};
                        // A behaviour other than these three leaves the prices as the parameters
                        // were constructed, and the request is still sent.
                        switch (order.OrderType.Behavior)
                        {
                            case OrderTypeBehavior.Limit:
                                // Tick size is taken at the current price. With tick 0.01 and
                                // offset 5, a price of 1.20 becomes 1.25, and a negative offset
                                // moves it down.
                                parameters.Price = order.Price +
                                                   order.Symbol.GetTickSize(order.Price) *
                                                   _offset;
                                break;

                            case OrderTypeBehavior.Stop:
                                parameters.TriggerPrice = order.TriggerPrice +
                                                          order.Symbol.GetTickSize(order.TriggerPrice) *
                                                          _offset;
                                break;

                            case OrderTypeBehavior.StopLimit:
                                // Stop-limit orders move the trigger and the limit price by the
                                // same tick count, each using the tick size at its own price.
                                parameters.TriggerPrice = order.TriggerPrice +
                                                          order.Symbol.GetTickSize(order.TriggerPrice) *
                                                          _offset;
                                parameters.Price =
                                    order.Price + order.Symbol.GetTickSize(order.Price) * _offset;
                                break;
                        }

                        parameters.SendingSource = _sendingSource;
                        Core.Instance.ModifyOrder(parameters);
                    });
                }, ResLocalizer.LocalizedResourceOrder);
        }
        public void Dispose() => _order = null;
    }
}
