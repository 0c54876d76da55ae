/*
 * Stop-loss rules for a single bracket input: display names, binding key, trailing support,
 * permission checks against the platform rules manager, the side-dependent tick direction and tick
 * count, and creation of stop-loss SlTpHolder objects. A bracket controller calls these members to
 * decide visibility, to compute default and displayed prices, and to rebuild its holder whenever
 * the value or trailing flag changes.
 */
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors
{
    internal class StopLossBehavior : IBracketBehavior
    {
        public string Name => "Stop loss";

        public string ShortName => "SL";

        public string BindTo => "stopLossItems";

        public bool CanBeTrailing => true;

        public bool IsAllowed(Symbol symbol, Account account, OrderType orderType)
        {
            // A missing or deleted symbol or account is refused without asking the rules manager.
            if (symbol == null || symbol.State == BusinessObjectState.Deleted || account == null || account.State == BusinessObjectState.Deleted)
                return false;
            // Without an order type, the rule is checked by account and symbol only.
            return (orderType == null ? Core.Instance.RulesManager.IsAllowed("Allow SL", account, symbol) : Core.Instance.RulesManager.IsAllowed("Allow SL", account, symbol, orderType)).Status == TradingOperationStatus.Pass;
        }

        public bool IsTrailingAllowed(Symbol symbol, Account account, OrderType orderType)
        {
            return (orderType == null ? Core.Instance.RulesManager.IsAllowed("Allow SL Trailing", account, symbol) : Core.Instance.RulesManager.IsAllowed("Allow SL Trailing", account, symbol, orderType)).Status == TradingOperationStatus.Pass;
        }

        /// <summary>
        /// Buys get -1 and sells +1, the opposite of take profit.
        /// </summary>
        public double GetTicksDirection(Side side) => side != Side.Buy ? 1.0 : -1.0;

        /// <summary>
        /// The price order is swapped by side, in the reverse arrangement to take profit.
        /// </summary>
        public double CalculateTicks(Side side, Symbol symbol, double priceFrom, double priceTo) => side != Side.Buy ? symbol.CalculateTicks(priceTo, priceFrom) : symbol.CalculateTicks(priceFrom, priceTo);

        public SlTpHolder CreateBracket(
            double value,
            PriceMeasurement priceMeasurement,
            bool trailingEnabled)
        {
            // No tracked price or handling type is set, so only value, measurement and trailing
            // flag shape the holder.
            var priceToTrack = double.NaN;
            var slHandlingType = double.NaN;
            return SlTpHolder.CreateSL(value, priceMeasurement, trailingEnabled, priceToTrack, slHandlingType);
        }
    }
}
