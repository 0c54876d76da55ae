/*
 * Works out which trading actions a panel may offer for an optional symbol and account by checking
 * the platform's positions and orders. Without a symbol only IsTradingAllowed is filled, and every
 * other flag keeps its default.
 */
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins
{
    public static class TradingOperationsProcessor
    {
        public static AllowedTradingOperationsResult GetAllowedOperationsFor(Symbol? symbol = null, Account? account = null)
        {
            AllowedTradingOperationsResult result = new AllowedTradingOperationsResult()
            {
                IsTradingAllowed = BusinessLayer.TradingOperations.IsAllowed(TradingOperation.None, new TradingOperationParameters() { Symbol = symbol, Account = account}).Status == TradingOperationStatus.Allowed,
            };

            if (symbol == null)
                return result;

            // Flatten-all looks at every position and order, not just those for this symbol.
            result.EnableFlattenAll = Core.Instance.Positions.Any() || Core.Instance.Orders.Any();
            // A null account matches positions on any account; only the first match is kept.
            Position? position = Core.Instance.Positions.FirstOrDefault(item => symbol.IsSameAs(item.Symbol) && (account == null || item.Account.Equals(account)));

            result.HaveOpenPositions = position != null;

            var nettingType = symbol.NettingType;
            // The symbol's netting type wins unless it is Default, in which case the account
            // decides. With no account, Default stays, so reverse, break-even and SL/TP adjustment
            // are all off.
            if (nettingType == NettingType.Default && account != null)
                nettingType = account.NettingType;

            result.AllowReversePosition = nettingType == NettingType.Position;

            var orderTypes = symbol.Connection?.BusinessObjects?.OrderTypes;
            // Break-even also needs the symbol's connection to offer an order type with stop
            // behavior. It is enabled only when the matched position reports that break-even is
            // possible.
            result.AllowBreakEven = nettingType == NettingType.Position && orderTypes != null && orderTypes.Any(a => a.Behavior == OrderTypeBehavior.Stop);
            result.EnableBreakEven = result.AllowBreakEven && position?.IsBreakevenPossible() == true;

            result.AllowedAdjustSlTp = nettingType == NettingType.Position;

            // Local orders count too. Each cancel flag turns on once any related order has that
            // side, order behavior or time in force.
            IOrder[] relatedOrders = Core.Instance.GetOrdersAndLocalOrders().Where(item => symbol.IsSameAs(item.Symbol) && (account == null || item.Account.Equals(account))).ToArray();
            result.HaveOpenOrders = relatedOrders.Length != 0;

            foreach (var order in relatedOrders)
            {
                if (!result.EnableCancelBuy && order.Side == Side.Buy) result.EnableCancelBuy = true;
                if (!result.EnableCancelSell && order.Side == Side.Sell) result.EnableCancelSell = true;
                if (!result.EnableCancelStops && order.OrderType!.Behavior == OrderTypeBehavior.Stop) result.EnableCancelStops = true;
                if (!result.EnableCancelLimits && order.OrderType!.Behavior == OrderTypeBehavior.Limit) result.EnableCancelLimits = true;
                if (!result.EnableCancelDays && order.TimeInForce == TimeInForce.Day) result.EnableCancelDays = true;
                if (!result.EnableCancelGTCs && order.TimeInForce == TimeInForce.GTC) result.EnableCancelGTCs = true;
            }
            return result;
        }
    }
}
