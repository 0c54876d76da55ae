/*
 * Removes either the stop-loss or the take-profit bracket from a parent order. Execute clears the
 * chosen bracket on a modify request built from the order and shows the order type's own
 * confirmation text for that request. The modification goes out on a background task only when the
 * user answers Yes.
 */
using TradingPlatform.PresentationLayer.Plugins;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class CancelBracketChartCommand : IChartCommand
    {
        private IOrder _parentOrder;
        private readonly CloseOrderType _bracketType;

        public CancelBracketChartCommand(IOrder parentOrder, CloseOrderType bracketType)
        {
            _parentOrder = parentOrder;
            _bracketType = bracketType;
        }

        public bool Visible => _parentOrder != null;

        public bool Enabled =>
            Core.Instance.RulesManager.IsAllowed(CoreActionType.Cancel, _parentOrder.Account, _parentOrder.Symbol,
                _parentOrder.OrderType).Status == TradingOperationStatus.Succeeded;

        public string VisualName => ResLocalizer.LocalizedResourceCancelBracket;

        public void Execute()
        {
            var parameters = new ModifyOrderRequestParameters(_parentOrder);

            // Only Sl clears the stop loss; any other bracket type clears the take profit.
            if (_bracketType == CloseOrderType.Sl)
            {
                parameters.StopLoss = null;
            }
            else
            {
                parameters.TakeProfit = null;
            }
           
            // Lot display follows the application setting for the symbol type, so the confirmation
            // shows quantity the same way the rest of the interface does.
            var message = _parentOrder.OrderType.GetConfirmMessage(parameters, new FormatSettings {DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(_parentOrder.Symbol.SymbolType)});
            
            Application.Instance.Notifications.ShowConfirmation(message, (a) =>
            {
                if(a != MessageBoxResult.Yes)
                    return;
                Task.Factory.StartNew(() => Core.Instance.ModifyOrder(parameters));
            }, ResLocalizer.LocalizedResourceOrder);
        }
        public void Dispose() => _parentOrder = null;
    }
}
