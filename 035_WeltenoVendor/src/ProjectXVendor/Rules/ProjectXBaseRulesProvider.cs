/*
 * Builds the default connection rules as a new list on each call. Trading is allowed. "Allow SL",
 * "Allow TP", time-in-force changes and order type changes are off. Level 2 is marked as
 * aggregated, and placement results are marked as carrying an order id. Order modification is
 * allowed separately for the Stop, Limit and Tr.stop order type ids.
 */
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;

namespace ProjectXVendor.Rules
{
    class ProjectXBaseRulesProvider : IProjectXRulesProvider
    {
        /// <summary>
        /// It is virtual so derived providers can call it and append rules. Each call returns a new
        /// list, so such additions never show up in another call's result. The token is not used.
        /// </summary>
        public virtual IList<MessageRule> GetRules(CancellationToken token)
        {
            // Three entries share the name "Allow modify order" and differ only in OrderTypeId, so
            // the list holds duplicate names on purpose.
            return new List<MessageRule>
            {
                new MessageRule
                {
                    Name = "Allow trading",
                    Value = true
                },
                new MessageRule
                {
                    Name = "Allow SL",
                    Value = false
                },
                new MessageRule
                {
                    Name = "Allow TP",
                    Value = false
                },
                new MessageRule
                {
                    Name = "Allow modify tif",
                    Value = false
                },
                new MessageRule
                {
                    Name = "Allow modify order type",
                    Value = false
                },
                new MessageRule
                {
                    Name = "LEVEL2_IS_AGGREGATED",
                    Value = true
                },
                new MessageRule
                {
                    Name = "PLACE_ORDER_TRADING_OPERATION_HAS_ORDER_ID",
                    Value = true
                },
                new MessageRule
                {
                    Name = "Allow modify order",
                    OrderTypeId = "Stop",
                    Value = true
                },
                new MessageRule
                {
                    Name = "Allow modify order",
                    OrderTypeId = "Limit",
                    Value = true
                },
                new MessageRule
                {
                    Name = "Allow modify order",
                    OrderTypeId = "Tr.stop",
                    Value = true
                }
            };
        }
    }
}
