/*
 * Keeps a PaperRequestManager of paper order requests and sorts them into option strategy groups,
 * indexed both by strategy name and by strategy id. Every change to a request goes through
 * ProcessPaper, which adds, updates or removes it in the manager. It then keeps the matching
 * group's request list in step through the protected OnCall hooks and raises the added, modified
 * or removed event. Groups come from strategy templates applied around the at-the-money strike of
 * the selected series, from a hand-picked set of requests, or are rebuilt from the manager's
 * requests by Populate. StrategyGroups and StrategyGroupsByIDs hold the same group objects and
 * must be changed together, and new ids come from StrategyIncrementID.
 */
using OptionAnalyticsPanel.AdditionalScreens.Strategies;
using OptionAnalyticsPanel.Panels.Renderer;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;

namespace OptionAnalyticsPanel.Business
{
    public class OptionAnalyticsProcessor
    {
        #region Fields

        /// <summary>
        /// The readonly modifier fixes the set reference only; its contents stay open to change by
        /// any caller.
        /// </summary>
        public readonly HashSet<string> RealPositionsSelectedCache;

        #endregion

        #region Properties

        public PriceModel PricingModel { get; set; }

        public OptionPriceType IVCalculationPrice { get; set; }

        public double InterestRatePercent { get; set; }

        public Symbol ActiveSymbol { get; set; }

        public Account ActiveAccount { get; set; }

        public Dictionary<OptionSerie, IList<Symbol>> SelectedOptions { get; set; }

        /// <summary>
        /// Strategy name to the groups with that name; each group's CurrentIndex is its 1-based
        /// position in this list.
        /// </summary>
        internal Dictionary<string, List<OptionStrategyGroupItem>> StrategyGroups { get; private set; }
        /// <summary>
        /// Strategy id to group, holding the same objects that StrategyGroups lists, so a group is
        /// found by id without searching every name.
        /// </summary>
        internal Dictionary<string, OptionStrategyGroupItem> StrategyGroupsByIDs { get; private set; }

        /// <summary>
        /// Next id to hand out; GenerateStrategyId returns the current value and then raises it,
        /// and Populate pushes it past numeric ids already in use.
        /// </summary>
        public long StrategyIncrementID { get; private set; }

        public PaperRequestManager PaperManager { get; private set; }

        #endregion

        #region Events

        public event Action<PaperModifyRequest> OnRequestAdded;
        public event Action<PaperModifyRequest> OnRequestModified;
        public event Action<PaperModifyRequest> OnRequestRemoved;

        public event Action OnSelectedChanged;

        #endregion

        #region Constructor

        public OptionAnalyticsProcessor(PaperRequestManager paperManager)
        {
            PaperManager = paperManager;
            SelectedOptions = new Dictionary<OptionSerie, IList<Symbol>>();
            StrategyGroups = new Dictionary<string, List<OptionStrategyGroupItem>>();
            StrategyGroupsByIDs = new Dictionary<string, OptionStrategyGroupItem>();
            RealPositionsSelectedCache = new HashSet<string>();
        }

        #endregion

        #region Implementation

        /// <summary>
        /// Paths: a known request with zero quantity is removed; a known request is updated with
        /// the given action; an unknown non-zero request is added; an unknown zero-quantity request
        /// is ignored. For add and modify the group hook runs before the event, while for removal
        /// the event fires first.
        /// </summary>
        internal void ProcessPaper(PaperModifyRequest request, ProcessPaperAction action = ProcessPaperAction.Replace)
        {
            if (PaperManager.Contains(request))
            {
                if (request.Quantity == 0)
                {
                    PaperManager.Remove(request);
                    OnRequestRemoved?.Invoke(request);

                    OnCallRemovePaper(request);
                    return;
                }

                var updatedRequest = PaperManager.Update(request, action);

                if (action == ProcessPaperAction.Increment && updatedRequest.Quantity == 0)
                {
                    // When an Increment update nets the stored request to zero (e.g. +2 stored, -2
                    // incremented), the call repeats with that result so it takes the removal
                    // branch above.
                    ProcessPaper(updatedRequest, action);
                    return;
                }

                OnCallModifyPaper(updatedRequest);
                OnRequestModified?.Invoke(updatedRequest);
            }
            else if (request.Quantity != 0)
            {
                PaperManager.Add(request);
                OnCallAddPaper(request);

                OnRequestAdded?.Invoke(request);
            }
        }

        /// <summary>
        /// Drops the request from its group, and once the group has no requests left the whole
        /// group is removed through RemoveStrategy.
        /// </summary>
        protected virtual void OnCallRemovePaper(PaperModifyRequest request)
        {
            if (request.StrategyId != null && StrategyGroupsByIDs.ContainsKey(request.StrategyId))
            {
                var strategy = StrategyGroupsByIDs[request.StrategyId];
                strategy.Requests.Remove(request);

                if (strategy.Requests.Count == 0)
                {
                    RemoveStrategy(request.StrategyId.ToString());
                    return;
                }
            }
        }

        /// <summary>
        /// Finds the group entry that Equals the updated request and replaces it, so the group
        /// points at the instance the manager returned.
        /// </summary>
        protected virtual void OnCallModifyPaper(PaperModifyRequest request)
        {
            if (request.StrategyId != null && StrategyGroupsByIDs.ContainsKey(request.StrategyId))
            {
                var strategy = StrategyGroupsByIDs[request.StrategyId];
                var index = strategy.Requests.FindIndex(r => r.Equals(request));
                if (index != -1)
                {
                    strategy.Requests[index] = request;
                }
            }
        }

        /// <summary>
        /// Only requests whose strategy id is already registered join a group, and the group stores
        /// a new request built from the one passed in, not that instance.
        /// </summary>
        protected virtual void OnCallAddPaper(PaperModifyRequest request)
        {
            if (request.StrategyId != null && StrategyGroupsByIDs.ContainsKey(request.StrategyId))
            {
                StrategyGroupsByIDs[request.StrategyId].Requests.Add(new PaperModifyRequest(request));
            }
        }

        /// <summary>
        /// Adds one unit of the active symbol at its last price; OrderTypeId is null when the
        /// symbol allows no market order type.
        /// </summary>
        internal void AddUnderlier()
        {
            if (ActiveSymbol == null)
            {
                return;
            }

            var request = new PaperModifyRequest
            {
                Symbol = ActiveSymbol,
                Account = ActiveAccount,
                Quantity = 1,
                OrderTypeId = ActiveSymbol.GetAlowedOrderTypes()
                    .FirstOrDefault(x => x.Behavior == OrderTypeBehavior.Market)?.Id,
                Price = ActiveSymbol.Last
            };

            ProcessPaper(request);
        }

        /// <summary>
        /// Zeroing the quantity on the passed object is what sends ProcessPaper down its removal
        /// branch.
        /// </summary>
        internal void CancelPaper(PaperModifyRequest request)
        {
            request.Quantity = 0;
            ProcessPaper(request);
        }

        /// <summary>
        /// Cancels through CancelPaper so each request fires its own removal event and group
        /// update.
        /// </summary>
        internal void CancelAllPaper()
        {
            foreach (var request in PaperManager.Requests)
            {
                CancelPaper(request);
            }
        }

        /// <summary>
        /// Paper quantities are signed (negative for sells, as AddOptionStrategy builds them), so
        /// the order takes the absolute value and the processor's active account. Only a Success
        /// response cancels the paper request; a null or failed response leaves it in the manager.
        /// </summary>
        internal virtual void PlacePaper(PaperModifyRequest request, bool invertSide = false)
        {
            var transformedRequest = new PlaceOrderRequestParameters(request)
            {
                Account = ActiveAccount,
                Quantity = Math.Abs(request.Quantity),
                SendingSource = "Options Analytics"
            };

            var response = Core.Instance.PlaceOrder(transformedRequest);

            if (response?.Status == TradingOperationResultStatus.Success)
            {
                CancelPaper(request);
            }
        }

        internal void PlaceAllPapers()
        {
            foreach (var request in PaperManager.Requests)
            {
                PlacePaper(request);
            }
        }

        internal void CallSelectedChanged()
        {
            OnSelectedChanged?.Invoke();
        }

        /// <summary>
        /// Matches through PaperModifyRequest.Equals against a template holding only symbol, strike
        /// as Price and expiration, so which requests match depends on the fields Equals compares;
        /// returns null when none match.
        /// </summary>
        internal PaperModifyRequest FindRequest(Symbol symbol, double strikePrice, DateTime expirationDate)
        {
            var template = new PaperModifyRequest
            {
                Symbol = symbol,
                Price = strikePrice,
                ExpirationTime = expirationDate
            };

            return PaperManager.Requests.FirstOrDefault(request => request.Equals(template));
        }

        /// <summary>
        /// Rebuilds every group from the manager's requests and raises OnRequestAdded for each
        /// request, grouped or not; StrategyIncrementID is only raised here, never reset.
        /// </summary>
        internal virtual void Populate()
        {
            var strategies = new OptionAnalyticsStrategyManager();

            StrategyGroups?.Clear();
            StrategyGroupsByIDs?.Clear();

            foreach (var paperPosition in PaperManager.Requests)
            {
                // A fake symbol is swapped for the real one looked up from its info, and is kept
                // when no real symbol is found.
                if (paperPosition.Symbol.State == BusinessObjectState.Fake)
                {
                    var realSymbol = Core.Instance.GetSymbol(paperPosition.Symbol.CreateInfo());

                    if (realSymbol != null)
                    {
                        paperPosition.Symbol = realSymbol;
                    }
                }

                if (!string.IsNullOrEmpty(paperPosition.StrategyName) && paperPosition.StrategyId != null)
                {
                    if (!StrategyGroups.ContainsKey(paperPosition.StrategyName))
                        StrategyGroups[paperPosition.StrategyName] = new List<OptionStrategyGroupItem>();

                    if (StrategyGroupsByIDs.ContainsKey(paperPosition.StrategyId) == false)
                    {
                        // Takes, from each list of defined strategies, the first template with
                        // this name, so the group is built on a clone of the first match, or with
                        // no template when none match.
                        var strategyTemplate = strategies.DefinedStrategies.Select(s =>
                            s.Value.FirstOrDefault(a => a.Name == paperPosition.StrategyName)).Where(a => a != null);

                        OptionStrategyGroupItem group = null;

                        if (strategyTemplate.Count() > 0)
                        {
                            group = new OptionStrategyGroupItem(paperPosition.StrategyName,
                                paperPosition.StrategyId, strategyTemplate.First().Clone());
                        }
                        else
                        {
                            group = new OptionStrategyGroupItem(paperPosition.StrategyName,
                                paperPosition.StrategyId);
                        }

                        if (!string.IsNullOrEmpty(paperPosition.StrategyTradingId))
                        {
                            group.ResetStrategyTradingId(paperPosition.StrategyTradingId);
                        }


                        StrategyGroupsByIDs[paperPosition.StrategyId] = group;
                        StrategyGroups[paperPosition.StrategyName].Add(group);

                        // Set after the add, so the first group of a name gets index 1, matching
                        // the Count + 1 used before the add elsewhere.
                        group.CurrentIndex = StrategyGroups[paperPosition.StrategyName].Count;

                        // Ids "3" and "7" leave the counter at least 8, so later generated ids
                        // don't collide; non-numeric ids leave it unchanged.
                        if (long.TryParse(paperPosition.StrategyId, out var strategyId))
                        {
                            StrategyIncrementID = Math.Max(StrategyIncrementID, strategyId + 1);
                        }
                    }

                    // Contains uses Equals, so requests that compare equal become a single entry
                    // in the group.
                    if (StrategyGroupsByIDs[paperPosition.StrategyId].Requests.Contains(paperPosition) == false)
                    {
                        StrategyGroupsByIDs[paperPosition.StrategyId].Requests.Add(paperPosition);
                    }
                }

                OnRequestAdded?.Invoke(paperPosition);
            }
        }

        /// <summary>
        /// Clears only the grouping and resets the id counter; requests in the manager are
        /// untouched.
        /// </summary>
        internal void ClearGrops()
        {
            StrategyGroups?.Clear();
            StrategyGroupsByIDs?.Clear();

            StrategyIncrementID = 0;
        }

        /// <summary>
        /// Builds one group per selected series whose expiration is listed in selectedOptions; a
        /// null list or an ATM price of 0 adds nothing.
        /// </summary>
        internal void AddOptionStrategy(string strategyName, OptionAnalyticsStrategyBase strategyTemplate, IEnumerable<DateTime> selectedOptions = null)
        {
            if (SelectedOptions == null || SelectedOptions.Count == 0)
                return;

            var ATMPrice = OptionAnalyticsUtils.GetATMPrice(ActiveSymbol);

            foreach (var selected in SelectedOptions)
            {
                if (selectedOptions == null || !selectedOptions.Contains(selected.Key.ExpirationDate) || ATMPrice == 0)
                    continue;

                var strategy = strategyTemplate.Clone();

                // Strikes are grouped and sorted ascending so an array index walks strike by
                // strike and each group can hold both a call and a put.
                var optionSymbols = selected.Value
                    .GroupBy(a => a.StrikePrice)
                    .OrderBy(a => a.Key)
                    .ToArray();

                var centralIndex = 0;
                var centralGroupIndex = 0;


                // With strikes 90, 100, 110 and ATM 105, centralGroupIndex is 2 (110) and
                // centralIndex is 1 (100); with ATM 100 both are 1. If every strike is below ATM
                // both stay 0, and if the lowest strike is above ATM centralIndex is -1.
                for (var i = 0; i < optionSymbols.Length; i++)
                {
                    if (optionSymbols[i].Key >= ATMPrice)
                    {
                        centralGroupIndex = i;
                        centralIndex = (optionSymbols[i].Key == ATMPrice ? i : i - 1);
                        break;
                    }
                }

                if (!StrategyGroups.ContainsKey(strategyName))
                    StrategyGroups[strategyName] = new List<OptionStrategyGroupItem>();

                var strategyId = GenerateStrategyId().ToString();

                // The group is registered before its legs go through ProcessPaper so
                // OnCallAddPaper finds the id and stores each leg in it.
                var strategyGroup =
                    new OptionStrategyGroupItem(strategyName, strategyId, strategy)
                    { CurrentIndex = StrategyGroups[strategyName].Count + 1 };

                StrategyGroups[strategyName].Add(strategyGroup);
                StrategyGroupsByIDs[strategyGroup.GroupId] = strategyGroup;

                foreach (var leg in strategy.Structure.Legs)
                {
                    Symbol activeSymbol = null;

                    // Calls use the strike at or above ATM and puts the strike at or below it,
                    // unless the rule forces both to the upper one; each leg's ATMPriceOffset must
                    // keep the index inside optionSymbols.
                    var singleCentralIndex = centralGroupIndex + leg.ATMPriceOffset;
                    var groupCentralIndex = centralIndex + leg.ATMPriceOffset;

                    if (strategy.Structure.Rule.UseSameATMPrice)
                        groupCentralIndex = singleCentralIndex;

                    if (leg.OptionType == OptionSymbolType.Underlier)
                    {
                        activeSymbol = ActiveSymbol;
                    }
                    else if (leg.OptionType == OptionSymbolType.Call)
                    {
                        // Each call or put leg needs a symbol of that type at its strike, since
                        // the request below reads Ask or Bid from it.
                        activeSymbol = optionSymbols[singleCentralIndex].FirstOrDefault(s => s.OptionType == TradingPlatform.BusinessLayer.OptionType.Call);
                    }
                    else if (leg.OptionType == OptionSymbolType.Put)
                    {
                        activeSymbol = optionSymbols[groupCentralIndex].FirstOrDefault(s => s.OptionType == TradingPlatform.BusinessLayer.OptionType.Put);
                    }


                    // Buys get positive quantity at the ask, sells negative quantity at the bid;
                    // the market order type is looked up on the underlying symbol.
                    var request = new PaperModifyRequest
                    {
                        Account = ActiveAccount,
                        Symbol = activeSymbol,
                        Quantity = leg.Side == Side.Buy
                            ? leg.Quantity
                            : -leg.Quantity,
                        Side = leg.Side,
                        Price = leg.Side == Side.Buy ? activeSymbol.Ask : activeSymbol.Bid,
                        OrderTypeId = ActiveSymbol.GetAlowedOrderTypes()
                            .FirstOrDefault(x => x.Behavior == OrderTypeBehavior.Market)?.Id,
                        StrategyId = strategyGroup.GroupId,
                        StrategyName = strategyName,
                        StrategyTradingId = strategyGroup.TradingTempId
                    };

                    ProcessPaper(request);
                }
            }
        }

        /// <summary>
        /// Does nothing for an unknown id.
        /// </summary>
        internal virtual void RemoveStrategy(string strategyId)
        {
            if (!StrategyGroupsByIDs.ContainsKey(strategyId))
            {
                return;
            }

            var group = StrategyGroupsByIDs[strategyId];
            // The id is unregistered first, so cancelling the group's requests below doesn't reach
            // OnCallRemovePaper's lookup and alter the list being iterated.
            StrategyGroupsByIDs.Remove(strategyId);

            // Groups after the removed one shift down by one, e.g. indexes 1, 2, 3 become 1, 2
            // after removing 2.
            for (int i = 0; i < StrategyGroups[group.StrategyName].Count; i++)
            {
                var g = StrategyGroups[group.StrategyName][i];

                if (g.CurrentIndex >= group.CurrentIndex && g.CurrentIndex > group.CurrentIndex)
                    g.CurrentIndex--;
            }

            StrategyGroups[group.StrategyName].Remove(group);

            // A name with no groups left is removed so StrategyGroups holds no empty lists.
            if (StrategyGroups[group.StrategyName].Count == 0)
                StrategyGroups.Remove(group.StrategyName);

            foreach (var request in group.Requests)
            {
                CancelPaper(request);
            }
        }

        /// <summary>
        /// Copies are taken before cancelling because CancelPaper zeroes the originals' quantity,
        /// and cancelling also empties and drops any old groups they were in.
        /// </summary>
        internal virtual void CreateCustomStrategyGroup(string groupName,
            IList<PaperModifyRequest> requests)
        {
            var selectedRequests = requests.Select(r => new PaperModifyRequest(r)).ToList();

            foreach (var request in requests)
            {
                CancelPaper(request);
            }

            if (!StrategyGroups.ContainsKey(groupName))
                StrategyGroups[groupName] = new List<OptionStrategyGroupItem>();

            var strategyId = GenerateStrategyId().ToString();

            var strategyGroup = new OptionStrategyGroupItem(groupName, strategyId)
            { CurrentIndex = StrategyGroups[groupName].Count + 1 };

            StrategyGroups[groupName].Add(strategyGroup);

            StrategyGroupsByIDs[strategyGroup.GroupId] = strategyGroup;

            foreach (var request in selectedRequests)
            {
                request.StrategyId = strategyGroup.GroupId;
                request.StrategyTradingId = strategyGroup.TradingTempId;
                request.StrategyName = strategyGroup.StrategyName;
                request.TestRealTableRowId = null;

                // Increment merges a copy into an equal request still in the manager instead of
                // replacing it.
                ProcessPaper(request, ProcessPaperAction.Increment);
            }
        }

        /// <summary>
        /// Same copy, cancel and re-add sequence as a custom group, but the copies carry no
        /// strategy fields, so OnCallAddPaper puts them in no group.
        /// </summary>
        internal void ExcludeFromStrategy(IList<PaperModifyRequest> requests)
        {
            var selectedRequests = requests.Select(r => new PaperModifyRequest(r)).ToList();

            foreach (var request in requests)
            {
                CancelPaper(request);
            }

            foreach (var request in selectedRequests)
            {
                request.TestRealTableRowId = null;

                request.StrategyId = null;
                request.StrategyName = null;
                request.StrategyTradingId = null;

                ProcessPaper(request, ProcessPaperAction.Increment);
            }
        }

        internal void UngroupStrategy(string strategyId)
        {
            if (!StrategyGroupsByIDs.ContainsKey(strategyId))
            {
                return;
            }

            // Copied before RemoveStrategy, which zeroes the group's own requests while cancelling
            // them.
            var selectedRequests = StrategyGroupsByIDs[strategyId].Requests.Select(r => new PaperModifyRequest(r)).ToList();

            RemoveStrategy(strategyId);

            foreach (var request in selectedRequests)
            {
                request.TestRealTableRowId = null;

                request.StrategyId = null;
                request.StrategyName = null;
                request.StrategyTradingId = null;

                ProcessPaper(request, ProcessPaperAction.Increment);
            }
        }

        /// <summary>
        /// Postfix increment: with the counter at 0 this returns 0 and leaves 1.
        /// </summary>
        protected long GenerateStrategyId() => StrategyIncrementID++;

        #endregion
    }
}
