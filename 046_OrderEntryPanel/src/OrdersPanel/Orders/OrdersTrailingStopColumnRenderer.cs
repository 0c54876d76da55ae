/*
 * Tells the trailing-stop column whether a row's stop is trailing: true only for an order whose
 * stop loss is trailing, and false otherwise.
 */
using OrdersPanel.Common;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Orders
{
    public class OrdersTrailingStopColumnRenderer : TrailingStopColumnRenderer
    {
        protected override bool IsTrStopEnabled(TableItem tableItem)
        {
            if (tableItem.DataObject is IOrder order)
                return order.StopLoss?.IsTrailing ?? false;

            return false;
        }
    }
}
