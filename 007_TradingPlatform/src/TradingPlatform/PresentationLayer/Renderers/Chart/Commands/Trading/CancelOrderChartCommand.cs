/*
 * Cancels one order after confirmation. Execute copies the order and chart into locals so the
 * callback still has them if Dispose runs first, and it builds the message from the order type. On
 * Yes it sends, from a thread-pool task, a cancel request tagged with the chart's sending source.
 */
using TradingPlatform.PresentationLayer.Plugins;
using System.Threading.Tasks;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    public class CancelOrderChartCommand : IChartCommand
    {
        private Chart _chart;
        private IOrder _order;

        public CancelOrderChartCommand(Chart chart, IOrder order)
        {
            _chart = chart;
            _order = order;
        }

        public bool Visible => true;

        public bool Enabled => _order != null;

        public string VisualName => ResLocalizer.LocalizedResourceCancelBracket;

        public void Execute()
        {
            var order = _order;
            var chart = _chart;
            // The cast to Order requires the concrete Order type; any other IOrder implementation
            // throws InvalidCastException here.
            var message = order.OrderType.GetCancelConfirmMessage(new CancelOrderRequestParameters {Order = (Order)order}, new FormatSettings {DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(order.Symbol.SymbolType)});
            Application.Instance.Notifications.ShowConfirmation(message, a =>
            {
                if (a == MessageBoxResult.Yes)
                {
                    Task.Run(() => Core.Instance.CancelOrder(new CancelOrderRequestParameters {Order = (Order)order, SendingSource = chart.SendingSource}));
                }
            }, ResLocalizer.LocalizedResourceOrder);
        }

        public void Dispose()
        {
            _chart = null;
            _order = null;
        }
    }
}
