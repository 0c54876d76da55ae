/*
 * Groups the paper requests that belong to one strategy instance, with a display name, a group id
 * and a temporary trading id. A group built without a strategy object counts as custom.
 * ResetStrategyId rewrites the id on the group and on every request it holds, while
 * ResetStrategyTradingId changes only the group's own trading id.
 */
using OptionAnalyticsPanel.AdditionalScreens.Strategies;
using System;
using System.Collections.Generic;

namespace OptionAnalyticsPanel.Business
{
    internal class OptionStrategyGroupItem
    {
        public OptionAnalyticsStrategyBase Strategy { get; private set; }
        public List<PaperModifyRequest> Requests { get; private set; }
        public long CurrentIndex { get; internal set; }
        public string StrategyName { get; private set; }
        public bool IsCustomGroup => Strategy == null;
        /// <summary>
        /// Shows the strategy name with its running index, e.g. name plus " #3" when CurrentIndex
        /// is 3.
        /// </summary>
        public string FormattedGroupName => $"{ StrategyName } #{ CurrentIndex }";
        public string GroupId { get; private set; }
        public string TradingTempId { get; private set; }

        public OptionStrategyGroupItem(string strategyName, string strategyId, OptionAnalyticsStrategyBase strategy)
            : this(strategyName, strategyId)
        {
            Strategy = strategy;
        }

        public OptionStrategyGroupItem(string strategyName, string strategyId)
        {
            StrategyName = strategyName;
            GroupId = strategyId;
            Requests = new List<PaperModifyRequest>();
            // Takes the first 20 characters of the hyphenated GUID text, so each new group gets a
            // fresh trading id.
            TradingTempId = Guid.NewGuid().ToString().Substring(0, 20);
        }

        internal void ResetStrategyId(string Id)
        {
            GroupId = Id;
            foreach (var request in Requests)
                request.StrategyId = Id;
        }

        internal void ResetStrategyTradingId(string tradingId)
        {
            TradingTempId = tradingId;
        }
    }
}
