/*
 * Take-profit counterpart of the stop-loss rules: the same null and deleted checks with the "Allow
 * TP" rule, tick direction and tick counting reversed, and no trailing support at all.
 */
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.ViewControllers.Brackets.Single.Behaviors
{
    internal class TakeProfitBehavior : IBracketBehavior
    {
        public string Name => "Take profit";

        public string ShortName => "TP";

        public string BindTo => "takeProfitItems";

        public bool CanBeTrailing => false;

        public bool IsAllowed(Symbol symbol, Account account, OrderType orderType)
        {
            if (symbol == null || symbol.State == BusinessObjectState.Deleted || account == null || account.State == BusinessObjectState.Deleted)
                return false;
            return (orderType == null ? Core.Instance.RulesManager.IsAllowed("Allow TP", account, symbol) : Core.Instance.RulesManager.IsAllowed("Allow TP", account, symbol, orderType)).Status == TradingOperationStatus.Pass;
        }

        /// <summary>
        /// Always false, matching CanBeTrailing, so the controller's permission check clears any
        /// trailing flag.
        /// </summary>
        public bool IsTrailingAllowed(Symbol symbol, Account account, OrderType orderType) => false;

        /// <summary>
        /// Buys get +1 and sells -1, the opposite of stop loss.
        /// </summary>
        public double GetTicksDirection(Side side) => side != Side.Buy ? -1.0 : 1.0;

        public double CalculateTicks(Side side, Symbol symbol, double priceFrom, double priceTo) => side != Side.Buy ? symbol.CalculateTicks(priceFrom, priceTo) : symbol.CalculateTicks(priceTo, priceFrom);

        public SlTpHolder CreateBracket(
            double value,
            PriceMeasurement priceMeasurement,
            bool trailingEnabled)
        {
            var priceToTrack = double.NaN;
            var slHandlingType = double.NaN;
            // CreateTP takes no trailing flag, so trailingEnabled is ignored here.
            return SlTpHolder.CreateTP(value, priceMeasurement, priceToTrack, slHandlingType);
        }
    }
}
