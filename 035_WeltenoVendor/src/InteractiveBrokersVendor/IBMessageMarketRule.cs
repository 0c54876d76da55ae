/*
 * Pairs a market rule id with the price increments the callback returned for it, storing the same
 * array.
 */
using IBApi;

namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageMarketRule : IBMessage
    {
        public readonly int MarketRuleId;
        public readonly PriceIncrement[] PriceIncrements;

        public IBMessageMarketRule(int marketRuleId, PriceIncrement[] priceIncrements)
        {
            MarketRuleId = marketRuleId;
            PriceIncrements = priceIncrements;
        }
    }
}
