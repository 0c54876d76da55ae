/*
 * Adjusts spot new-order queries and trade messages on top of the shared vendor factory. For one
 * order type combined with one quantity-definition setting, the order's Total is sent as the quote
 * quantity instead of a quantity. A positive trailing delta is scaled into an integer. Trade
 * messages take their side from IsBuyer and update the activity observer when one exists.
 */
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
namespace 낗
{
    internal class SpotMessageFactory : 낙.VendorFactory {
        public SpotMessageFactory(낙.VendorContext context) : base(context) { }
        public override BinanceNewOrderQueryParams 낿(OrderRequestParameters parameters) {
            var query = base.낿(parameters);
            if (query.OrderType == a.co.낭낰() && !string.IsNullOrEmpty(parameters.QuantityDefinitionSettingName) && parameters.QuantityDefinitionSettingName == a.co.냥()) {
                query.Quantity = null;
                query.QuoteQuantity = (decimal)parameters.Total;
            }
            double trailingDelta = 낙.OrderAdditionalParameters.냬(parameters.AdditionalParameters);
            if (trailingDelta > 0) {
                // Scales by 100 and truncates, so 1.5 becomes 150 and 1.234 becomes 123.
                query.TrailingDelta = (long)(trailingDelta * 100.0d);
            }
            return query;
        }
        public override MessageTrade 낿(BinanceAccountTrade trade) {
            var message = base.낿(trade);
            message.Side = trade.IsBuyer ? TradingPlatform.BusinessLayer.Side.Buy : TradingPlatform.BusinessLayer.Side.Sell;
            // Runs after the side is set, using the message's symbol id and time.
            vendorContext.UserActivityObserver?.Update(message.SymbolId, message.DateTime);
            return message;
        }
    }
}
