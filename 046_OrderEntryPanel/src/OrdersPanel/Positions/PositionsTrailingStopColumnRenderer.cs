/*
 * Enables the trailing-stop cell only for position rows whose stop loss uses a trailing order
 * type.
 */
using OrdersPanel.Common;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Positions
{
    public class PositionsTrailingStopColumnRenderer : TrailingStopColumnRenderer
    {
        protected override bool IsTrStopEnabled(TableItem tableItem)
        {
            var position = (Position)tableItem.DataObject;

            if (position is null)
            {
                return false;
            }

            // A null position, stop loss or order type makes the comparison false, which disables
            // the cell.
            return position.StopLoss?.OrderType?.Behavior == OrderTypeBehavior.TrailingOrder;
        }
    }
}
