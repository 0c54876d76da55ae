/*
 * Keeps extra info for each paper request of an option watchlist, keyed by the request's
 * UniqueIdHash, and mirrors each strategy group as a platform synthetic. PlacePaper writes that
 * hash into the order comment, so trades that arrive through TradeAdded or come from trade history
 * are matched back to their info entry by comment. Adding a paper rebuilds its entry from history,
 * removing one drops it, and Populate clears and replays every entry. Creating, removing or
 * re-identifying a strategy group calls SynhronizeSynthetics so the synthetics follow the groups.
 * The Settings property persists the paper requests and each entry's comment, and live trades
 * reach entries only between Subscribe and Unsubscribe.
 */
using OptionAnalyticsPanel.Business;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace OptionAnalyticsPanel.OptionWatchlist
{
    /// <summary>
    /// Processor for Options Watchlist based processing.
    /// Responsible for managing and processing option watchlists.
    /// </summary>
    class OptionWatchlistProcessor : OptionAnalyticsProcessor, ICustomizable
    {
        /// <summary>
        /// Additional information for option watchlists.
        /// </summary>
        protected Dictionary<string, OptionWatchlistAdditionalInfo> watchlistAdditionalInfo;

        protected Dictionary<string, string> linkedSynthetics = new Dictionary<string, string>();

        /// <summary>
        /// Synthetics created here are moved into this group, and the removal pass in
        /// SynhronizeSynthetics looks only at synthetics in this group.
        /// </summary>
        private const string OPTION_WATCHLIST_GROUP = "Option Watchlist Strategies";

        /// <summary>
        /// Initializes a new instance of the <see cref="OptionWatchlistProcessor"/> class.
        /// </summary>
        /// <param name="paperManager">The paper request manager to use.</param>
        public OptionWatchlistProcessor(PaperRequestManager paperManager) : base(paperManager)
        {
            watchlistAdditionalInfo = new Dictionary<string, OptionWatchlistAdditionalInfo>();
        }

        /// <summary>
        /// Places a paper option order based on option watchlist parameters.
        /// </summary>
        /// <param name="request">The option watchlist parameters.</param>
        /// <param name="invertSide">Indicates if the order side should be inverted.</param>
        /// <exception cref="ArgumentNullException">Thrown when the account is null.</exception>
        internal override void PlacePaper(PaperModifyRequest request, bool invertSide)
        {
            // The account is checked first; without one, no order parameters are built and nothing
            // is sent.
            if (request.Account == null)
                throw new ArgumentNullException("Account", $"The 'Account' is null");


            // The comment carries the request's UniqueIdHash, which UpdateAdditionalInfo and
            // OnCallAddPaper later compare against trade comments. Quantity is the absolute value,
            // so a TradingQuantity of -3 sends 3 and leaves direction to Side.
            var orderRequestParameters = new PlaceOrderRequestParameters(request)
            {
                Account = request.Account,
                Quantity = Math.Abs(request.TradingQuantity),
                Comment = request.UniqueIdHash,
                SendingSource = "Options Watchlist",
            };

            if (invertSide)
            {
                // Only Buy becomes Sell; any other side value becomes Buy.
                orderRequestParameters.Side = orderRequestParameters.Side == Side.Buy ? Side.Sell : Side.Buy;
            }
            Core.Instance.PlaceOrder(orderRequestParameters);
        }

        /// <summary>
        /// Populates the processor and refreshes additional information from trades.
        /// </summary>
        internal override void Populate()
        {
            // Base population runs first; entries are then cleared so earlier state is discarded
            // before the history is applied again.
            base.Populate();

            foreach (OptionWatchlistAdditionalInfo info in watchlistAdditionalInfo.Values)
                info.Clear();

            // GetTrades returns an empty list when there is no active connection or the request
            // fails, which leaves every entry cleared.
            foreach (Trade t in this.GetTrades())
            {
                UpdateAdditionalInfo(t);
            }
        }

        protected override void OnCallAddPaper(PaperModifyRequest request)
        {
            base.OnCallAddPaper(request);

            // A missing entry is created with an empty comment, the same default that
            // GetAdditionalItem and ResetStrategyId use.
            if (!watchlistAdditionalInfo.TryGetValue(request.UniqueIdHash, out OptionWatchlistAdditionalInfo info))
            {
                watchlistAdditionalInfo[request.UniqueIdHash] = info = new OptionWatchlistAdditionalInfo(request.UniqueIdHash, string.Empty);
            }
            info.Clear();

            // Each added paper fetches the whole session's trade history for the active
            // connection, and only trades whose comment equals this request's hash are applied.
            foreach (Trade t in this.GetTrades())
            {
                if (string.IsNullOrEmpty(t.Comment))
                    continue;

                if (info.Id.Equals(t.Comment))
                {
                    info.Update(t);
                }
            }
        }

        protected override void OnCallRemovePaper(PaperModifyRequest request)
        {
            base.OnCallRemovePaper(request);

            // Only the info entry is dropped; a later add for the same hash rebuilds it from
            // history.
            watchlistAdditionalInfo.Remove(request.UniqueIdHash);
        }

        /// <summary>
        /// Gets the settings for this processor.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                // Both groups are hidden from the user and hold state that is saved and restored
                // with the panel.
                List<SettingItem> settings = new List<SettingItem>
                {
                    new SettingItemGroup("PaperRequests", PaperManager.Settings)
                    {
                        VisibilityMode = VisibilityMode.NotVisibleForUser
                    }
                };

                // Each info entry is saved as a string item whose name is the Id and whose value
                // is the Comment, which is the shape the setter reads back.
                var additionalInfoList = this.watchlistAdditionalInfo.Values.Select(s => (SettingItem)(new SettingItemString(s.Id, s.Comment))).ToList();
                settings.Add(new SettingItemGroup("AdditionalInfoGroup", additionalInfoList) { VisibilityMode = VisibilityMode.NotVisibleForUser });
    
                return settings;
            }

            set
            {
                if (value.GetItemByName("PaperRequests") is SettingItemGroup paperRequests)
                    PaperManager.Settings = paperRequests.Value as List<SettingItem>;

                if (value.GetItemByName("AdditionalInfoGroup") is SettingItemGroup additionalInfo)
                {
                    // The dictionary is replaced wholesale and keyed by Id. The getter takes names
                    // from dictionary keys, so saved Ids are distinct. Only Id and Comment are
                    // restored, not data derived from trades.
                    this.watchlistAdditionalInfo = (additionalInfo.Value as IList<SettingItem>)?.Select(i => new OptionWatchlistAdditionalInfo(i.Name, i.Value.ToString())).ToDictionary(k => k.Id, v => v);
                }
            }
        }

        /// <summary>
        /// Subscribes to trade-related events.
        /// </summary>
        internal void Subscribe()
        {
            // Pair each Subscribe with one Unsubscribe, because subscribing twice makes every new
            // trade update its entry twice.
            Core.Instance.TradeAdded += Instance_TradeAdded;
        }

        /// <summary>
        /// Unsubscribes from trade-related events.
        /// </summary>
        internal void Unsubscribe()
        {
            Core.Instance.TradeAdded -= Instance_TradeAdded;
        }


        /// <summary>
        /// Resets the strategy identification and updates paper requests accordingly.
        /// </summary>
        /// <param name="strategyId">The ID of the strategy to reset.</param>
        internal void ResetStrategyId(string strategyId)
        {
            // An unknown id returns without changing anything.
            if (!this.StrategyGroupsByIDs.TryGetValue(strategyId, out var optionStrategyGroup))
            {
                return;
            }

            foreach (PaperModifyRequest r in optionStrategyGroup.Requests)
            {
                // Entries for the group's current requests are removed before the reset, which
                // discards their trade-derived data.
                watchlistAdditionalInfo.Remove(r.UniqueIdHash);
            }

            // The name is captured before the reset because GenerateSyntheticName includes
            // TradingTempId, and the reset changes it.
            string oldSyntheticName = GenerateSyntheticName(optionStrategyGroup);
            // The new id is the first 20 characters of a GUID string: eight hex digits, a hyphen,
            // four digits, a hyphen, four digits, a hyphen and one more digit.
            optionStrategyGroup.ResetStrategyTradingId(Guid.NewGuid().ToString().Substring(0, 20));

            // Copies are taken first, and every copy gets the new TradingTempId and an info entry
            // before any Replace is processed.
            var copy = optionStrategyGroup.Requests.Select(r => new PaperModifyRequest(r)).ToList();
            foreach (var r in copy)
            {
                r.StrategyTradingId = optionStrategyGroup.TradingTempId;

                // If a copy's hash is the same after the new trading id, this recreates the entry
                // removed above with an empty comment.
                if (!watchlistAdditionalInfo.TryGetValue(r.UniqueIdHash, out OptionWatchlistAdditionalInfo info))
                {
                    watchlistAdditionalInfo[r.UniqueIdHash] = info = new OptionWatchlistAdditionalInfo(r.UniqueIdHash, string.Empty);
                }
            }

            foreach (PaperModifyRequest r in copy)
            {
                this.ProcessPaper(r, ProcessPaperAction.Replace);
            }

            // The sync creates or updates the synthetic under the new name. With no id passed, its
            // removal pass does not match the old name, so that synthetic is removed explicitly
            // below.
            SynhronizeSynthetics();

            if (oldSyntheticName != GenerateSyntheticName(optionStrategyGroup))
            {
                Synthetic staleSynthetic = Core.Instance.Synthetics.FirstOrDefault(s => s.Name == oldSyntheticName);
                if (staleSynthetic != null)
                    Core.Instance.RemoveSynthetic(staleSynthetic);
            }
        }

        /// <summary>
        /// Callers always receive an entry. An unknown id is added with an empty comment, so
        /// Settings will persist it from then on.
        /// </summary>
        internal OptionWatchlistAdditionalInfo GetAdditionalItem(string uniqueRequestId)
        {
            if (!watchlistAdditionalInfo.TryGetValue(uniqueRequestId, out OptionWatchlistAdditionalInfo info))
            {
                watchlistAdditionalInfo[uniqueRequestId] = info = new OptionWatchlistAdditionalInfo(uniqueRequestId, string.Empty);
            }

            return info;
        }

        /// <summary>
        /// Handles the event when a new trade is added.
        /// </summary>
        /// <param name="trade">The trade that was added.</param>
        private void Instance_TradeAdded(Trade trade)
        {
            UpdateAdditionalInfo(trade);
        }

        /// <summary>
        /// Updates additional information based on a trade.
        /// </summary>
        /// <param name="trade">The trade to update additional information from.</param>
        private void UpdateAdditionalInfo(Trade trade)
        {
            // Trades with no comment, or with a comment that is not a tracked UniqueIdHash, are
            // ignored.
            if (string.IsNullOrEmpty(trade.Comment))
                return;

            if (!watchlistAdditionalInfo.TryGetValue(trade.Comment, out OptionWatchlistAdditionalInfo info))
                return;

            info.Update(trade);
        }

        private IList<Trade> GetTrades(Connection connection, CancellationToken token)
        {
            var core = Core.Instance;
            // History runs from terminal start to now, so each call covers the whole session for
            // that connection.
            var tradesRequest = new TradesHistoryRequestParameters()
            {
                From = Core.Instance.TimeUtils.StartTerminalDateTimeUtc,
                To = Core.Instance.TimeUtils.DateTimeUtcNow,
                CancellationToken = token,
            };

            return core.GetTrades(tradesRequest, connection.Id);
        }

        /// <summary>
        /// Gets the trades associated with this processor.
        /// </summary>
        /// <returns>A list of trades.</returns>
        private IList<Trade> GetTrades()
        {
            IList<Trade> trades = new List<Trade>();

            // No active symbol or connection yields an empty list rather than an error.
            if (ActiveSymbol?.Connection == null)
                return trades;

            try
            {
                // The token limits the request to 60 seconds; any exception is logged and the
                // initial empty list is returned.
                var cts = new CancellationTokenSource(TimeSpan.FromSeconds(60));
                trades = GetTrades(ActiveSymbol.Connection, cts.Token);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e, $"{nameof(OptionWatchlistProcessor)}: GetTrades");
            }

            return trades;
        }


        internal override void CreateCustomStrategyGroup(string groupName, IList<PaperModifyRequest> requests)
        {
            base.CreateCustomStrategyGroup(groupName, requests);

            // Sync runs after the base has added the group, so the new group gets its synthetic.
            SynhronizeSynthetics();
        }

        internal override void RemoveStrategy(string strategyId)
        {
            base.RemoveStrategy(strategyId);
            // The base removes the group first, so the sync loop no longer sees it. Synthetics in
            // the watchlist group whose name ends with "[strategyId]" are then removed, which
            // matches the bracketed suffix that GenerateSyntheticName writes.
            SynhronizeSynthetics(strategyId);
        }

        private void SynhronizeSynthetics(string toRemoveId = null)
        {
            // An exception is logged and ends the sync where it happened; synthetics already added
            // or reinitialized stay as they are.
            try
            {
                var processed = new Dictionary<string, Synthetic>();
                foreach (OptionStrategyGroupItem item in StrategyGroupsByIDs.Values)
                {
                    string newSyntheticName = GenerateSyntheticName(item);
                    var newItems = new List<SyntheticItem>();
                    foreach (PaperModifyRequest request in item.Requests)
                    {
                        // Each leg uses the request quantity as both coefficient and trade ratio,
                        // and TradeComment carries the same UniqueIdHash that PlacePaper writes
                        // into order comments.
                        newItems.Add(new SyntheticItem()
                        {
                            Symbol = request.Symbol,
                            Coefficient = request.Quantity,
                            TradeRatio = request.Quantity,
                            TradeComment = request.UniqueIdHash
                        });
                    }

                    // Synthetics are matched by name alone, so a group whose generated name is
                    // unchanged reuses its existing synthetic.
                    Synthetic existingSynthetic = Core.Instance.Synthetics.FirstOrDefault(s => s.Name == newSyntheticName);
                    if (existingSynthetic != null)
                    {
                        bool needUpdate = true;

                        if (existingSynthetic.Items.Count != newItems.Count)
                        {
                            needUpdate = true;
                        }
                        else
                        {
                            for (int i = 0; i < existingSynthetic.Items.Count; i++)
                            {
                                if (existingSynthetic.Items[i].Symbol != newItems[i].Symbol ||
                                    existingSynthetic.Items[i].Coefficient != newItems[i].Coefficient)
                                {
                                    needUpdate = true;
                                    break;
                                }
                            }
                        }

                        if (needUpdate)
                        {
                            // Reinitializing keeps the synthetic instance already registered in
                            // Core instead of adding a second one with the same name.
                            existingSynthetic.Reinitialize(newItems);
                        }

                        processed[newSyntheticName] = existingSynthetic;
                        continue;
                    }

                    // A new synthetic uses the Multiply price modifier and is moved into the
                    // watchlist group before it is added to Core, so the removal pass below can
                    // find it later.
                    var newSynthetic = new Synthetic(
                        newSyntheticName,
                        SyntheticPriceModifierType.Multiply,
                        newItems
                    );

                    newSynthetic.RenameGroup(OPTION_WATCHLIST_GROUP);

                    Core.Instance.AddSynthetic(newSynthetic);
                    processed[newSyntheticName] = newSynthetic;
                }

                var toRemove = new List<Synthetic>();
                foreach (Synthetic synthetic in Core.Instance.Synthetics.Where(s => s.Group?.GroupName == OPTION_WATCHLIST_GROUP))
                {
                    // With no id the suffix is "[]", because null concatenates as empty, so only
                    // names ending in empty brackets are removed. With id "7",
                    // "OptionWatchlistStrategy_Straddle_abc[7]" is removed.
                    if (synthetic.Name.EndsWith("[" + toRemoveId + "]"))
                        toRemove.Add(synthetic);
                }

                foreach (Synthetic synthetic in toRemove)
                {
                    Core.Instance.RemoveSynthetic(synthetic);
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        public string GenerateSyntheticName(OptionStrategyGroupItem item)
        {
            // StrategyName "Straddle", TradingTempId "abc" and GroupId "7" give
            // "OptionWatchlistStrategy_Straddle_abc[7]". The bracketed part is what removal
            // matches, and the middle part changes when ResetStrategyId resets the trading id.
            return $"OptionWatchlistStrategy_{item.StrategyName}_{item.TradingTempId}[{item.GroupId}]";
        }
    }
}
