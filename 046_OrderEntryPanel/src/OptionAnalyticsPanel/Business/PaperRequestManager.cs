/*
 * Keeps the panel's list of paper requests and saves and restores it through the platform
 * settings. Add skips any request that Equals an existing entry. Update swaps a matching entry for
 * the caller's request after carrying over its price and row id, and Remove runs Update before
 * dropping every match. The Settings getter writes one group per request, and the setter rebuilds
 * requests and passes them through Add, so duplicates in saved data collapse.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.Business
{
    public class PaperRequestManager : ICustomizable
    {
        private List<PaperModifyRequest> _requests;
        /// <summary>
        /// Returns a new list so callers cannot change the stored order or membership, but the
        /// request objects inside are the same instances.
        /// </summary>
        public List<PaperModifyRequest> Requests => _requests.ToList();

        public PaperRequestManager()
        {
            _requests = new List<PaperModifyRequest>();
        }

        internal void Add(PaperModifyRequest request)
        {
            // Duplicate check is a linear scan with PaperModifyRequest.Equals.
            if (Contains(request))
                return;

            _requests.Add(request);
        }

        internal bool Contains(PaperModifyRequest request)
        {
            return _requests.Any(r => r.Equals(request));
        }

        internal void Remove(PaperModifyRequest request)
        {
            // Running Update first gives the caller's object the stored price and row id before
            // the match is dropped.
            Update(request, ProcessPaperAction.Replace);

            _requests.RemoveAll(r => r.Equals(request));
        }

        internal PaperModifyRequest Update(
            PaperModifyRequest request,
            ProcessPaperAction action = ProcessPaperAction.Replace)
        {
            // Only the first match is found and replaced.
            var index = _requests.FindIndex(r => r.Equals(request));

            // A new request without a row id inherits the stored one, so the table row stays
            // linked.
            if (index != -1 && string.IsNullOrEmpty(request.TestRealTableRowId))
                request.TestRealTableRowId = _requests[index].TestRealTableRowId;

            if (index != -1)
            {
                var request_updated = _requests[index];
                // The price always comes from the stored entry, so the first price sticks through
                // later updates.
                request.Price = request_updated.Price;
                // Increment adds the stored quantity and re-derives the side, e.g. stored 3 plus
                // new -5 gives -2 and Sell; Replace keeps the caller's quantity and side.
                if (action == ProcessPaperAction.Increment)
                {
                    request.Quantity += request_updated.Quantity;
                    request.Side = OptionAnalyticsUtils.GetSideByQuantity(request.Quantity);
                }
                // The stored object is swapped for the caller's instance, not edited in place.
                _requests[index] = request;
            }

            // When nothing matches, the request comes back unchanged and is not added.
            return request;
        }

        #region ICustomizable
        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> result = new List<SettingItem>();

                foreach (var request in _requests)
                {
                    var groupItems = new List<SettingItem>
                    {
                        new SettingItemSymbol("Symbol", request.Symbol),
                        new SettingItemDouble("Quantity", request.Quantity),
                        new SettingItemBoolean("IsSelected", request.IsSelected),
                        new SettingItemString("OrderTypeId", request.OrderTypeId),
                        new SettingItemDouble("OpenPrice", request.Price),
                        new SettingItemDouble("TradingQuantity", request.TradingQuantity),
                        new SettingItemInteger("Side", (int)request.Side)
                    };
                    // The strategy id is written only alongside a non-empty strategy name.
                    if (!string.IsNullOrEmpty(request.StrategyName))
                    {
                        groupItems.Add(new SettingItemString("StrategyName", request.StrategyName));
                        groupItems.Add(new SettingItemString("StrategyId", request.StrategyId));
                    }
                    if (!string.IsNullOrEmpty(request.StrategyTradingId))
                        groupItems.Add(new SettingItemString("StrategyTradingId", request.StrategyTradingId));

                    // Groups are unnamed; each one is a single request, told apart only by
                    // position.
                    result.Add(new SettingItemGroup("", groupItems));
                }

                return result;
            }
            set
            {
                foreach (SettingItem settingItem in value)
                {
                    // The setter appends to the current list without clearing it, so loading into
                    // a non-empty manager merges.
                    if (settingItem is SettingItemGroup groupItem && groupItem.Value is List<SettingItem> items)
                    {
                        var request = new PaperModifyRequest();
                        // Symbol, Quantity, IsSelected, OrderTypeId and OpenPrice are required in
                        // that nesting; if any is missing the request is skipped silently, while
                        // Side, TradingQuantity and the strategy fields are optional.
                        if (items.GetItemByName("Symbol") is SettingItemSymbol symbol)
                        {
                            request.Symbol = (Symbol)symbol.Value;
                            if (items.GetItemByName("Quantity") is SettingItemDouble quantity)
                            {
                                request.Quantity = (double)quantity.Value;
                                if (items.GetItemByName("Side") is SettingItemInteger sideItem)
                                    request.Side = (Side)sideItem.Value;

                                if (items.GetItemByName("IsSelected") is SettingItemBoolean isSelected)
                                {
                                    request.IsSelected = (bool)isSelected.Value;

                                    if (items.GetItemByName("OrderTypeId") is SettingItemString orderTypeId)
                                    {
                                        request.OrderTypeId = (string)orderTypeId.Value;
                                        if (items.GetItemByName("OpenPrice") is SettingItemDouble openPrice)
                                        {
                                            request.Price = (double)openPrice.Value;
                                            if (items.GetItemByName("TradingQuantity") is SettingItemDouble tradingQuantity)
                                                request.TradingQuantity = (double)tradingQuantity.Value;

                                            if (items.GetItemByName("StrategyName") is SettingItemString strategyName)
                                                request.StrategyName = (string)strategyName.Value;

                                            if (items.GetItemByName("StrategyId") is SettingItemString strategyId)
                                                request.StrategyId = (string)strategyId.Value;

                                            if (items.GetItemByName("StrategyTradingId") is SettingItemString strategyTradingId)
                                                request.StrategyTradingId = (string)strategyTradingId.Value;

                                            // Going through Add drops restored entries that equal
                                            // one already present.
                                            Add(request);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        #endregion
    }
}
