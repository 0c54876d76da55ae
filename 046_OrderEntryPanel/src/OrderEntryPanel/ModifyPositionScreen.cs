/*
 * Builds the order-entry model for a window that modifies an existing position, taking the
 * Position from the plugin parameters. When a position is given, GetModelForPopulate starts from
 * the base model, sets the quantity and fills the stop-loss and take-profit holders from the
 * orders attached to the position. When no position is given, it returns a model with empty
 * request parameters.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using context = TradingPlatform.PresentationLayer.Plugins.PluginClosingContext;
using HtmlAction = TradingPlatform.PresentationLayer.Plugins.HtmlAction;
using Size = System.Drawing.Size;

namespace OrderEntryPanel
{
    public class ModifyPositionScreen : PositionScreen<OrderEntryPanel.ViewModels.ModifyScreens.ModifyPositionViewModel, OrderEntryPanel.Views.ModifyScreens.ModifyPositionScreenView>
    {
        public static PluginInfo GetInfo()
        {
            return new PluginInfo()
            {
                Name = nameof(ModifyPositionScreen),
                FolderName = nameof(OrderEntryPanel),
                Title = loc.key("Modify position"),
                TemplateName = "layoutModifyPosition.html",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    HeaderVisible = true,
                    WindowDefaultPositionType = NativeWindowDefaultPositionType.CenterParent,
                }
            };
        }

        private protected override OrderEntryModel GetModelForPopulate(PluginParameters args = null)
        {
            // With no arguments, or no Position stored under "PARAMETER", the base model is
            // skipped and a model with fresh, empty request parameters is returned.
            if (args == null || !args.TryGetValue("PARAMETER", out Position position))
            {
                return new OrderEntryModel
                {
                    OrderParameters = new PlaceOrderRequestParameters()
                };
            }

            OrderEntryModel model = base.GetModelForPopulate(args);

            double quantity = position.Quantity;

            // When the symbol type is not shown in lots, the position quantity is converted by lot
            // size: for example, 2 with LotSize 100 becomes 200. A position without a symbol keeps
            // its raw quantity.
            if (position.Symbol != null && !Application.Instance.NeedDisplayQuantityInLots(position.Symbol.SymbolType))
            {
                quantity *= position.Symbol.LotSize;
            }

            model.OrderParameters.Quantity = quantity;

            Order slOrder = position.StopLoss;
            Order tpOrder = position.TakeProfit;

            if (slOrder != null)
            {
                if (slOrder.OrderType?.Behavior == OrderTypeBehavior.TrailingStop)
                {
                    // A trailing stop is stored as a tick offset from the current price rather
                    // than as a price. The argument order swaps with the position side.
                    double ticks = position.Side == Side.Buy ? position.Symbol.CalculateTicks(slOrder.TriggerPrice, position.CurrentPrice) : position.Symbol.CalculateTicks(position.CurrentPrice, slOrder.TriggerPrice);

                    model.OrderParameters.StopLoss = SlTpHolder.CreateSL(ticks, PriceMeasurement.Offset, true, double.NaN, double.NaN);
                }
                else
                {
                    // A stop-limit stop loss is keyed on its trigger price. Every other
                    // non-trailing type uses its order price.
                    model.OrderParameters.StopLoss = SlTpHolder.CreateSL(slOrder.OrderType?.Behavior == OrderTypeBehavior.StopLimit ? slOrder.TriggerPrice : slOrder.Price);
                }
            }

            if (tpOrder != null)
            {
                model.OrderParameters.TakeProfit = SlTpHolder.CreateTP(tpOrder.Price);
            }

            return model;
        }
    }
}
