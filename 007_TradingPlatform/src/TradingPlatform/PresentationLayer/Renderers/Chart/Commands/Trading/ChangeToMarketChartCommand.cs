/*
 * Converts an order into a market order after the user confirms, sending the modification from a
 * thread-pool task. The order is captured in a local before the dialog, so Dispose cannot clear it
 * mid-flow.
 */
using TradingPlatform.PresentationLayer.Plugins;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class ChangeToMarketChartCommand : IChartCommand
    {
        private IOrder _order;

        public ChangeToMarketChartCommand(IOrder order)
        {
            _order = order;
        }

        public bool Visible => true;

        public bool Enabled => _order != null && Core.Instance.RulesManager.IsAllowed(CoreActionType.ModifyOrder, _order.Account, _order.Symbol, _order.OrderType).Status == TradingOperationStatus.Succeeded;

        public string VisualName => ResLocalizer.LocalizedResourceChange;

        public void Execute()
        {
            var order = _order;
            Application.Instance.Notifications.ShowConfirmation(ResLocalizer.LocalizedResourceQuestionSellChangeToMarket, (a) =>
            {
                if(a != MessageBoxResult.Yes)
                    return;
            
                Task.Run(() =>
                {
                    // The price is the quote on the side the order trades: Ask for buys, Bid for
                    // sells. It is read when the task runs, not when the menu opened.
                    var parameters = new ModifyOrderRequestParameters(order) {Price = order.Side == Side.Buy ? order.Symbol.Ask : order.Symbol.Bid, OrderTypeId = OrderType.Market};
                    Core.Instance.ModifyOrder(parameters);
                });
            }, ResLocalizer.LocalizedResourceOrder);
        }

        public void Dispose() => _order = null;
    }
}
