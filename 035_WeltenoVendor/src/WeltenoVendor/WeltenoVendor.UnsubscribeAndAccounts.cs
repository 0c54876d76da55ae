/*
 * Handles quote unsubscription, option-underlier cleanup, depth-of-market snapshots built from
 * order book data, and account loading for the vendor. UnSubscribeSymbol looks up cached reference
 * data and maps a Level2 request to a current contract. It clears the bit for the quote type and,
 * only when the flags changed, re-issues or drops the engine subscription; options go through the
 * underlier bookkeeping. GetAccounts registers a response waiter, requests active accounts and
 * waits for the reply. It then checks each account against the rules provider's required IB or FCM
 * id, caches it, and subscribes to its events.
 */
using com.prideren.omne.oo;
using com.prideren.rapi;
using WeltenoVendor;
using WeltenoVendor.RulesProviders;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text.Json;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Symbol ids missing from rSymbolsCache, or without a flag record in
        /// currentSubscribtionFlags, return without any engine call.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!this.rSymbolsCache.TryGetValue(parameters.SymbolId, out var rSymbol))
                return;

            // For Level2 requests rSymbol is replaced with the resolved contract, so every later
            // engine call in this method targets that contract rather than the requested id.
            var symbolIdToSubscribe = this.GetSymbolIdToSubscribeLevel2(parameters, ref rSymbol);

            if (!this.currentSubscribtionFlags.TryGetValue(symbolIdToSubscribe, out var subscribtion))
                return;

            // This snapshot lets the method skip engine work when the request clears a bit that
            // was not set, for example removing Best from a Prints-only subscription.
            var oldFlags = subscribtion.SubscriptionFlags;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    subscribtion.SubscriptionFlags &= ~SubscriptionFlags.Best;
                    break;

                case SubscribeQuoteType.Last:
                    subscribtion.SubscriptionFlags &= ~SubscriptionFlags.Prints;
                    this.lastStorages.TryRemove(symbolIdToSubscribe, out _);
                    break;

                case SubscribeQuoteType.Level2:
                    // level2AliasMap holds the requested ids that share one resolved contract, and
                    // depth stays active until the last of them leaves. Example: two ids map to
                    // the same front month, so after the first unsubscribes one alias remains and
                    // Quotes is kept.
                    if (this.level2AliasMap.TryGetValue(symbolIdToSubscribe, out var symbols1))
                        symbols1.Remove(parameters.SymbolId);

                    if (this.rulesProvider.AggregatedLevel2)
                    {
                        // A missing map entry leaves symbols1 null, which also counts as having no
                        // aliases left.
                        if (symbols1 == null || !symbols1.Any())
                            subscribtion.SubscriptionFlags &= ~SubscriptionFlags.Quotes;
                    }
                    else
                    {
                        // In this mode depth is cancelled directly with unsubscribeDbo and the
                        // flags are not changed, so the method then returns at the oldFlags check.
                        if (symbols1 == null || !symbols1.Any())
                        {
                            this.oEngine.unsubscribeDbo(rSymbol.Exchange, rSymbol.Symbol, double.NaN, subscribtion.Context);
                            // Dropping the MBO rebuild state means a later subscription for this
                            // contract starts its rebuild state again.
                            this.mboRebuildStateBySymbol.Remove(symbolIdToSubscribe);
                        }
                    }
                    break;
            }

            if (oldFlags == subscribtion.SubscriptionFlags)
                return;

            var instrumentType = GetSymbolType(rSymbol.InstrumentType);

            if (subscribtion.SubscriptionFlags != 0)
            {
                // The existing engine subscription is removed before subscribing again with the
                // remaining flags. Example: Best|Prints minus Prints leads to an unsubscribe, then
                // a subscribe with Best|daybarFlags.
                if (oldFlags != 0)
                {
                    if (instrumentType == SymbolType.Options)
                        this.UnSubscribeForUnderlier(rSymbol);
                    else
                        this.oEngine.unsubscribe(rSymbol.Exchange, rSymbol.Symbol);
                }

                // daybarFlags go only into the engine request and are never stored in
                // subscribtion.SubscriptionFlags, so they do not affect the zero test above.
                var finalFlags = subscribtion.SubscriptionFlags | this.daybarFlags;

                if (instrumentType == SymbolType.Options)
                    this.SubscribeForUnderlier(rSymbol, finalFlags, subscribtion);
                else
                    this.oEngine.subscribe(rSymbol.Exchange, rSymbol.Symbol, finalFlags, subscribtion.Context);
            }
            else
            {
                // No flags remain, so the whole engine subscription for the symbol or its
                // underlier is dropped.
                if (instrumentType == SymbolType.Options)
                    this.UnSubscribeForUnderlier(rSymbol);
                else
                    this.oEngine.unsubscribe(rSymbol.Exchange, rSymbol.Symbol);
            }
        }

        /// <summary>
        /// Options are grouped by underlying plus expiration. The engine is unsubscribed by
        /// underlying only when the group's last symbol is removed, and both group maps are then
        /// cleared.
        /// </summary>
        public void UnSubscribeForUnderlier(RefDataInfo info)
        {
            var underlyingId = GenerateOptionsUnderlyingId(info.Underlying, info.Expiration);

            if (this.subscribedOptionsByUnderlyings.TryGetValue(underlyingId, out var symbolsIds))
                symbolsIds.Remove(info.Symbol);

            // symbolsIds is null when no group exists for this underlying id, and nothing else
            // happens in that case.
            if (symbolsIds != null && symbolsIds.Count == 0)
            {
                this.oEngine.unsubscribeByUnderlying(info.Underlying, info.Exchange, info.Expiration);
                this.subscribedOptionsByUnderlyings.Remove(underlyingId, out var _);
                this.subscribedContextsByUnderlyings.Remove(underlyingId, out _);
            }
        }

        private bool HasSubscriptions(string symbolId)
        {
            // True only when a record exists and at least one flag bit is set.
            return this.currentSubscribtionFlags.TryGetValue(symbolId, out var flags) && flags.SubscriptionFlags != 0;
        }

        private string GetSymbolIdToSubscribeLevel2(SubscribeQuotesParameters parameters, ref RefDataInfo? rSymbol)
        {
            // Non-Level2 requests keep their own id and leave rSymbol unchanged.
            if (parameters.SubscribeType != SubscribeQuoteType.Level2)
                return parameters.SymbolId;

            var current = this.GetCurrentSymbolForFuture(rSymbol);
            rSymbol = current;
            return GenerateSymbolId(current.Symbol, current.Exchange);
        }

        private static DOMQuote CreateDom(OrderBookInfo obj, string symbolId)
        {
            // Whole seconds since the Unix epoch plus a microsecond part: Ssboe 1000 and Usecs 250
            // give 1000.000250 seconds after the epoch, in UTC.
            var timestamp = DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs);

            return new DOMQuote(symbolId, timestamp)
            {
                Asks = obj.Asks.Select(item => CreateLevel(item, symbolId, timestamp)).ToList(),
                Bids = obj.Bids.Select(item => CreateLevel(item, symbolId, timestamp)).ToList(),
            };
        }

        private static Level2Quote CreateLevel(AskInfo item, string symbolId, DateTime time)
        {
            // The quote id is built from the price, so each ask price is a single level. A size of
            // zero marks the level Closed.
            return new Level2Quote(QuotePriceType.Ask, symbolId, $"ask_{item.Price}", item.Price, item.Size, time)
            {
                ImpliedSize = item.ImpliedSize,
                Closed = item.Size == 0,
                NumberOrders = item.NumOrders
            };
        }

        private static Level2Quote CreateLevel(BidInfo item, string symbolId, DateTime time)
        {
            // Bid counterpart of the ask builder, with quote ids prefixed "bid_" so they stay
            // distinct from ask ids at the same price.
            return new Level2Quote(QuotePriceType.Bid, symbolId, $"bid_{item.Price}", item.Price, item.Size, time)
            {
                ImpliedSize = item.ImpliedSize,
                Closed = item.Size == 0,
                NumberOrders = item.NumOrders
            };
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return rulesProvider.GetRules(token);
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            var entities = new List<MessageAccount>();
            var waiter = new ResponseWaiter<AccountListInfo>(Interlocked.Increment(ref this.requestId));
            // The waiter is registered before the request is sent, so a reply arriving under
            // ACCOUNTS_LIST_CONTEXT can find it.
            this.responcesCache[ACCOUNTS_LIST_CONTEXT] = waiter;
            this.oEngine.getAccounts(Constants.ACCOUNT_STATUS_ACTIVE);
            // A 15-second timeout, or a reply without data, yields an empty account list rather
            // than an error.
            var isLoaded = waiter.WaitForResponse(TimeSpan.FromSeconds(15), token);
            this.responcesCache.TryRemove(waiter.RequestId, out _);

            if (!isLoaded)
                return entities;

            if (waiter.Response == null)
                return entities;

            // The full reply is kept for AvoidAccountNameDublication, including accounts skipped
            // below.
            this.loadedAccounts = waiter.Response;

            foreach (var item in waiter.Response.Accounts)
            {
                // Accounts whose RMS status is not active, or that lack RMS info, are skipped
                // unless displayNonActiveAccounts is set.
                if (this.displayNonActiveAccounts == false && item.RmsInfo?.Status != ACTIVE_ACCOUNT)
                    continue;
                // For each branded rules provider, an account must carry the brand id as its IbId
                // or FcmId. A single mismatching account throws and aborts the whole load; a match
                // sets cachedBrandName.
                if (rulesProvider is QuaneTixRulesProvider)
                {
                    if (item.IbId != "WelvoTo.com" && item.FcmId != "WelvoTo.com")
                        throw new Exception("Only WelvoTo.com accounts are allowed. Your FCM: " + item.FcmId + ", IB: " + item.IbId + ".");

                    this.cachedBrandName = "WelvoTo.com";
				}
                if (rulesProvider is ZenvoMexRulesProvider)
					if (item.IbId != ZENVOMEX_IB_ID && item.FcmId != ZENVOMEX_IB_ID)
						throw new Exception("Only " + CONNECTION_GROUP_ZENVOMEX + " accounts are allowed. Your FCM: " + item.FcmId + ", IB: " + item.IbId + ".");
					else 
                        this.cachedBrandName = CONNECTION_GROUP_ZENVOMEX;

                if (rulesProvider is MellaToRulesProvider)
					if (item.IbId != MELLATO_ID && item.FcmId != MELLATO_ID)
						throw new Exception("Only " + CONNECTION_GROUP_MELLATO + " accounts are allowed. Your FCM: " + item.FcmId + ", IB: " + item.IbId + ".");
					else 
						this.cachedBrandName = CONNECTION_GROUP_MELLATO;

				if (rulesProvider is PriteNixRulesProvider)
					if (item.IbId != PRITENIX_ID && item.FcmId != PRITENIX_ID)
						throw new Exception("Only " + CONNECTION_GROUP_PRITENIX + " accounts are allowed. Your FCM: " + item.FcmId + ", IB: " + item.IbId + ".");
					else
						this.cachedBrandName = CONNECTION_GROUP_PRITENIX;

				if (rulesProvider is RenriRoRulesProvider)
                {
					if (item.IbId != "RenriRo" && item.FcmId != "RenriRo")
						throw new Exception("Only RenriRo Funding accounts are allowed. Your FCM: " + item.FcmId + ", IB: " + item.IbId + ".");

					this.cachedBrandName = "RenriRo";
				}

				if (rulesProvider is TelviFenRulesProvider)
					if (item.IbId != TELVIFEN_ID && item.FcmId != TELVIFEN_ID)
						throw new Exception("Only SylaLix accounts are allowed. Your FCM: " + item.FcmId + ", IB: " + item.IbId + ".");
					else
						this.cachedBrandName = CONNECTION_GROUP_TELVIFEN;

				// Later lookups by account id read rAccountsCache, and event subscription starts
				// here for every account that passed the checks.
				this.rAccountsCache[item.AccountId] = item;
                this.SubscribeEventsByAccount(item);

                entities.Add(this.CreateMessageAccount(item));
            }

            // Sorted by name so the returned order is the same from one connect to the next.
            entities = entities.OrderBy(a => a.AccountName).ToList();
            Core.Instance.Loggers.Log("Welteno accounts on connect: " + String.Join(",", entities.Select(x => x.AccountId + "-" + x.AccountName)));

            return entities;
        }

        /// <summary>
        /// A name shared by more than one loaded account gets its id as a prefix, so two "Main"
        /// accounts become "123 Main" and "456 Main". Any exception is logged and the plain name is
        /// returned.
        /// </summary>
        private string AvoidAccountNameDublication(string accName, string id)
        {
            string name = accName;

            try
            {
                if (loadedAccounts != null)
                {
                    if (loadedAccounts.Accounts.Count(acc => acc.AccountName == accName) > 1)
                    {
                        name = id + " " + accName;
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return name;
        }
    }
}
