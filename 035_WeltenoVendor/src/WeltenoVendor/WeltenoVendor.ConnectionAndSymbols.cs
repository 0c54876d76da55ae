/*
 * Connection lifecycle and symbol lookup for a trading vendor built on an asynchronous engine
 * (oEngine), whose replies arrive through callback events. Each request takes a fresh id from
 * requestId and registers a ResponseWaiter in responcesCache before the engine call, so the
 * callback can find the waiter. The caller blocks for up to 15 seconds and then removes the entry,
 * whether or not a reply came. GetExchanges stores allowedExchanges, which SearchSymbols and
 * GetFutureContracts use as a filter. Instruments found by those searches go into rSymbolsCache,
 * so GetNonFixedSymbol can later resolve the same ids without asking the engine again.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Tears down in a fixed order: background work first, then engine subscriptions, then the
        /// session, then event handlers. Each step checks for null, so a second call, or a call
        /// after a failed connect, skips what was never set up.
        /// </summary>
        public override void Disconnect()
        {
            base.Disconnect();

            // Cancelling this source stops the UpdateUserInfo task that OnConnected started.
            // Nulling it lets the next OnConnected create a fresh one.
            if (this.recalculateAllCancelationTokenSource != null)
            {
                this.recalculateAllCancelationTokenSource.Cancel();
                this.recalculateAllCancelationTokenSource.Dispose();
                this.recalculateAllCancelationTokenSource = null;
            }

            if (this.oEngine != null)
            {
                // Unsubscribes the four per-account streams (brackets, orders, PnL,
                // auto-liquidate) for every loaded account before logging out.
                if (this.loadedAccounts != null)
                {
                    foreach (var account in this.loadedAccounts.Accounts)
                    {
                        this.oEngine.unsubscribeBracket(account);
                        this.oEngine.unsubscribeOrder(account);
                        this.oEngine.unsubscribePnl(account);
                        this.oEngine.unsubscribeAutoLiquidate(account);
                    }
                }

                // Logout and shutdown each have their own try block, so shutdown still runs if
                // logout throws. Both errors are only logged, so Disconnect itself does not fail.
                try
                {
                    this.oEngine.logout();
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                try
                {
                    this.oEngine.shutdown();
                }
                catch (Exception e)
                {
                    Core.Instance.Loggers.Log(e);
                }

                // Dropping the engine reference makes the null check above skip the engine steps
                // on any later Disconnect.
                this.oEngine = null;
            }


            // Detaches every handler, so events raised on this callbacks object after disconnect
            // no longer reach this vendor's handlers.
            if (this.oCallbacks != null)
            {
                this.oCallbacks.AlertRecieved -= OCallbacks_AlertRecieved;
                this.oCallbacks.UserProfileRecieved -= OCallbacks_UserProfileRecieved;
                this.oCallbacks.ExchangeListRecieved -= OCallbacks_ExchangeListRecieved;
                this.oCallbacks.InstrumentSearchRecieved -= OCallbacks_InstrumentSearchRecieved;
                this.oCallbacks.RefDataRecieved -= OCallbacks_RefDataRecieved;
                this.oCallbacks.OptionListRecieved -= OCallbacks_OptionListRecieved;
                this.oCallbacks.InstrumentByUnderlyingRecieved -= OCallbacks_InstrumentByUnderlyingRecieved;
                this.oCallbacks.BinaryContractListRecieved -= OCallbacks_BinaryContractListRecieved;
                this.oCallbacks.BarRecieved -= OCallbacks_BarRecieved;
                this.oCallbacks.BarReplayRecieved -= OCallbacks_BarReplayRecieved;
                this.oCallbacks.TradePrintRecieved -= OCallbacks_TradePrintRecieved;
                this.oCallbacks.TradeReplayRecieved -= OCallbacks_TradeReplayRecieved;
                this.oCallbacks.BestBidAskQuoteRecieved -= OCallbacks_BestBidAskQuoteRecieved;
                this.oCallbacks.BestAskQuoteRecieved -= OCallbacks_BestAskQuoteRecieved;
                this.oCallbacks.BestBidQuoteRecieved -= OCallbacks_BestBidQuoteRecieved;
                this.oCallbacks.OpenPriceRecieved -= OCallbacks_OpenPriceRecieved;
                this.oCallbacks.HighPriceRecieved -= OCallbacks_HighPriceRecieved;
                this.oCallbacks.LowPriceRecieved -= OCallbacks_LowPriceRecieved;
                this.oCallbacks.ClosePriceRecieved -= OCallbacks_ClosePriceRecieved;
                this.oCallbacks.SettlementPriceRecieved -= OCallbacks_SettlementPriceRecieved;
                this.oCallbacks.OpenInterestRecieved -= OCallbacks_OpenInterestRecieved;
                this.oCallbacks.TradeVolumeRecieved -= OCallbacks_TradeVolumeRecieved;
                this.oCallbacks.LimitOrderBookRecieved -= OCallbacks_LimitOrderBookRecieved;
                this.oCallbacks.AskQuoteRecieved -= OCallbacks_AskQuoteRecieved;
                this.oCallbacks.BidQuoteRecieved -= OCallbacks_BidQuoteRecieved;
                this.oCallbacks.DboRecieved -= OCallbacks_DboRecieved;
                this.oCallbacks.DboBookRebuildRecieved -= OCallbacks_DboBookRebuildRecieved;
                this.oCallbacks.AccountListRecieved -= OCallbacks_AccountListRecieved;
                this.oCallbacks.AccountUpdateRecieved -= OCallbacks_AccountUpdateRecieved;
                this.oCallbacks.TradeRouteListRecieved -= OCallbacks_TradeRouteListRecieved;
                this.oCallbacks.OpenOrderReplayRecieved -= OCallbacks_OpenOrderReplayRecieved;
                this.oCallbacks.OrderReplayRecieved -= OCallbacks_OrderReplayRecieved;
                this.oCallbacks.LineUpdateRecieved -= OCallbacks_LineUpdateRecieved;
                this.oCallbacks.FailureReportRecieved -= OCallbacks_FailureReportRecieved;
                this.oCallbacks.FillReportRecieved -= OCallbacks_FillReportRecieved;
                this.oCallbacks.RejectReportRecieved -= OCallbacks_RejectReportRecieved;
                this.oCallbacks.PnlUpdateRecieved -= OCallbacks_PnlUpdateRecieved;
                this.oCallbacks.PnlReplayRecieved -= OCallbacks_PnlReplayRecieved;
                this.oCallbacks.ExecutionReplayRecieved -= OCallbacks_ExecutionReplayRecieved;
                this.oCallbacks.PriceIncrUpdateRecieved -= OCallbacks_PriceIncrUpdateRecieved;
                this.oCallbacks.BracketReplayRecieved -= OCallbacks_BracketReplayRecieved;
                this.oCallbacks.BracketUpdateRecieved -= OCallbacks_BracketUpdateRecieved;
                this.oCallbacks.AutoLiquidateRecieved -= OCallbacks_AutoLiquidateRecieved;
                this.oCallbacks.ProductRmsListRecieved -= OCallbacks_ProductRmsListRecieved;
            }

            this.debugLogger?.Dispose();
        }

        /// <summary>
        /// Reports the connection state in three stages: removed account, queued engine alerts,
        /// then OS network availability. The first failing stage decides the result.
        /// </summary>
        public override PingResult Ping()
        {
            // This flag is set elsewhere when an account disappears. A Disconnected result here
            // makes the platform drop and re-establish the session.
            if (this.needRecconectBecauseOfRemovedAccount)
            {
                Core.Instance.Loggers.Log("Welteno:Ping account was removed. Disconnect will be initiated.", LoggingLevel.Trace);
                return PingResult.Disconnected();
            }

            // Drains queued alerts until one of the five fatal types appears, and returns at the
            // first one. Non-fatal alerts are discarded, and any alerts behind a fatal one stay
            // queued for the next Ping.
            while (this.alertInfoQueue.TryDequeue(out var alertInfo))
            {
                switch (alertInfo.AlertType)
                {
                    case com.prideren.rapi.AlertType.ConnectionClosed:
                    case com.prideren.rapi.AlertType.ConnectionBroken:
                    case com.prideren.rapi.AlertType.LoginFailed:
                    case com.prideren.rapi.AlertType.ForcedLogout:
                    case com.prideren.rapi.AlertType.ShutdownSignal:
                        Core.Instance.Loggers.Log($"Welteno:Ping alert {alertInfo.AlertType} received. Disconnect will be initiated.", LoggingLevel.Trace);
                        // Only ForcedLogout sets StopReconnecting. The other fatal alerts let the
                        // platform try to reconnect.
                        return new PingResult() { State = PingEnum.Disconnected, StopReconnecting = alertInfo.AlertType == com.prideren.rapi.AlertType.ForcedLogout };
                }
            }

            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                Core.Instance.Loggers.Log("Welteno:Ping Network unavailable.", LoggingLevel.Trace);
                return new PingResult() { State = PingEnum.Disconnected };
            }

            return new PingResult() { State = PingEnum.Ok };
        }

        /// <summary>
        /// Runs after the session is up. It starts a background user-info refresh, sends the login
        /// audit, then loads product risk settings for every cached account, one account at a time.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);

            // UpdateUserInfo gets its own token rather than the connect token, so it outlives this
            // call until Disconnect cancels it.
            this.recalculateAllCancelationTokenSource = new CancellationTokenSource();
            var rToken = this.recalculateAllCancelationTokenSource.Token;
            Task.Factory.StartNew(() => UpdateUserInfo(rToken), rToken);
            ReportLoginUserAudit(token);

            // For each account, sends a product RMS request and waits up to 15 seconds. The
            // connect token can cut the wait short.
            foreach (var rAccount in this.rAccountsCache.Values)
            {
                ResponseWaiter<com.prideren.rapi.ProductRmsListInfo> productRmsListInfoWaiter = new ResponseWaiter<com.prideren.rapi.ProductRmsListInfo>(Interlocked.Increment(ref this.requestId));
                this.responcesCache[productRmsListInfoWaiter.RequestId] = productRmsListInfoWaiter;

                this.oEngine.getProductRmsInfo(rAccount, productRmsListInfoWaiter.RequestId);
                var result = productRmsListInfoWaiter.WaitForResponse(TimeSpan.FromSeconds(15), token);
                this.responcesCache.TryRemove(productRmsListInfoWaiter.RequestId, out var _);
                // A timeout for any single account throws, which aborts OnConnected for all
                // remaining accounts.
                if (!result)
                    throw new Exception("Could not have ProductRmsInfo for account id: " + rAccount.AccountId);

                // Stores product settings per account id, keyed by ProductCode. ToDictionary
                // throws if a reply lists the same product code twice.
                this.rmsProductsCache[rAccount.AccountId] = productRmsListInfoWaiter.Response.Products.ToDictionary(x => x.ProductCode, x => x);
            }
        }

        /// <summary>
        /// Sends user details to an audit service, but only once a brand name has been cached. Runs
        /// synchronously on the connect path.
        /// </summary>
        public void ReportLoginUserAudit(CancellationToken cancellationToken)
        {
            try
            {
                string AppInfoUrl = "https://gateway.accounts.example/";
                string ApiToken = "<API_TOKEN>";

                if (!string.IsNullOrEmpty(this.cachedBrandName))
                {
                    this.userAudit = new UsersAudit.UsersAuditManager(AppInfoUrl, "QuareviaConnection", ApiToken);
                    this.userAudit.SendUserInfo(this.cachedUserName, this.cachedIsLive, this.cachedBrandName, cancellationToken);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Marks the symbol list as open-ended, which pairs with GetNonFixedSymbol resolving ids on
        /// demand.
        /// </summary>
        public override bool AllowNonFixedList => true;

        /// <summary>
        /// Requests the exchange list and maps each name to a MessageExchange, using the name as
        /// both Id and ExchangeName.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            ResponseWaiter<com.prideren.rapi.ExchangeListInfo> exchangeListInfoWaiter = new ResponseWaiter<com.prideren.rapi.ExchangeListInfo>(Interlocked.Increment(ref this.requestId));
            this.responcesCache[exchangeListInfoWaiter.RequestId] = exchangeListInfoWaiter;

            this.oEngine.listExchanges(exchangeListInfoWaiter.RequestId);
            var result = exchangeListInfoWaiter.WaitForResponse(TimeSpan.FromSeconds(15), token);
            this.responcesCache.TryRemove(exchangeListInfoWaiter.RequestId, out var _);
            // On timeout or an empty reply, returns an empty list and keeps the previous
            // allowedExchanges.
            if (!result)
                return new List<MessageExchange>();

            if (exchangeListInfoWaiter.Response == null)
                return new List<MessageExchange>();

            // Saves the exchange names that later searches use to drop instruments from other
            // exchanges.
            this.allowedExchanges = exchangeListInfoWaiter.Response.Exchanges.ToArray();
            return exchangeListInfoWaiter.Response.Exchanges.Select(item => new MessageExchange() { Id = item, ExchangeName = item }).ToList();
        }

        /// <summary>
        /// Returns the default symbol set when loadDefaultSymbols is on, and an empty list
        /// otherwise. Ids use the "symbol@exchange" form that GetNonFixedSymbol splits.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            var symbols = new List<MessageSymbol>();

            if (this.loadDefaultSymbols)
            {
                string[] commonSymbols = new string[]   {
                "YM@CBOT", "RTY@CME", "MES@CME", "MNQ@CME", "MYM@CBOT", "M2K@CME", "NKD@CME",

                "ES@CME", "NQ@CME", "6A@CME", "6C@CME", "6J@CME", "6N@CME", "6S@CME",
                "6E@CME", "6B@CME", "M6A@CME", "M6B@CME", "MCD@CME", "M6E@CME", "MJY@CME",
                "NIY@CME", "QM@NYMEX", "CL@NYMEX", "NG@NYMEX","MGC@COMEX", "SI@COMEX", "GC@COMEX", "ZC@CBOT",

                "ZB@CBOT", "ZN@CBOT", "ZF@CBOT", "ZT@CBOT", "UB@CBOT", "ZQ@CBOT",

                "FDAX@EUREX", "FGBL@EUREX"
                };

                // Resolves the default ids concurrently, since each GetNonFixedSymbol call blocks
                // on engine round-trips. As a result, the order of the output list can differ
                // between runs.
                Parallel.ForEach(commonSymbols, new ParallelOptions() { CancellationToken = token }, (s) =>
                {
                    if(token.IsCancellationRequested) return;

                    try
                    {
                        MessageSymbol symbol = this.GetNonFixedSymbol(new GetSymbolRequestParameters() { SymbolId = s });
                        if (symbol != null)
                        {
                            // List<T> is not thread-safe, so parallel workers add through a lock.
                            lock (symbols)
                                symbols.Add(symbol);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A symbol that throws is logged and left out, so one bad id does not
                        // empty the list.
                        Core.Instance.Loggers.Log(ex.Message, LoggingLevel.System);
                    }
                });
            }


            return symbols;
        }

        /// <summary>
        /// Searches each requested exchange for symbols containing FilterName. Results are
        /// filtered, cached and deduplicated by id.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var msgRawSymbols = new List<MessageSymbolInfo>();

            ReadOnlyCollection<com.prideren.rapi.SearchTerm> searchList = new ReadOnlyCollection<com.prideren.rapi.SearchTerm>(new List<com.prideren.rapi.SearchTerm>()
            {
                new com.prideren.rapi.SearchTerm(com.prideren.rapi.SearchField.Symbol, com.prideren.rapi.SearchOperator.Contains, requestParameters.FilterName, false)
            });

            foreach (var exchangeId  in requestParameters.ExchangeIds)
            {
                ResponseWaiter<com.prideren.rapi.InstrumentSearchInfo> instrumentSearchInfoWaiter = new ResponseWaiter<com.prideren.rapi.InstrumentSearchInfo>(Interlocked.Increment(ref this.requestId));
                this.responcesCache[instrumentSearchInfoWaiter.RequestId] = instrumentSearchInfoWaiter;

                bool result = false;
                // The lock keeps the send and the wait together, so only one search is outstanding
                // at a time across concurrent callers. This wait does not observe a cancellation
                // token.
                lock (this.searchSymbolsRequestLockObject)
                {
                    oEngine.searchInstrument(exchangeId, searchList, instrumentSearchInfoWaiter.RequestId);
                    result = instrumentSearchInfoWaiter.WaitForResponse(TimeSpan.FromSeconds(15));
                }

                this.responcesCache.TryRemove(instrumentSearchInfoWaiter.RequestId, out var _);
                if (result && instrumentSearchInfoWaiter.Response != null)
                {
                    foreach (var instrument in instrumentSearchInfoWaiter.Response.Instruments)
                    {
                        if (this.allowedExchanges.Contains(instrument.Exchange))
                        {
                            var msgSymbol = new MessageSymbolInfo(GenerateSymbolId(instrument));
                            FillSymbolInfo(msgSymbol, instrument);

                            // Instruments that FillSymbolInfo could not classify are skipped.
                            if (msgSymbol.SymbolType == SymbolType.Unknown)
                                continue;

                            // Expired futures are hidden unless displayExpiredFutureContracts is
                            // set. The cutoff is one day back from now: a contract that expired 25
                            // hours ago is dropped, while one that expired 23 hours ago is kept.
                            if (msgSymbol.SymbolType == SymbolType.Futures && !this.displayExpiredFutureContracts)
                            {
                                if (msgSymbol.ExpirationDate <= DateTime.UtcNow.AddDays(-1))
                                    continue;
                            }

                            // Caching the raw instrument lets GetNonFixedSymbol resolve this id
                            // later without another engine lookup.
                            this.rSymbolsCache[msgSymbol.Id] = instrument;
                            msgRawSymbols.Add(msgSymbol);
                        }
                    }
                }
            }

            // Keeps the first entry for each Id, because the same instrument can come back from
            // searches on several exchanges.
            return msgRawSymbols.GroupBy(x => x.Id).Select(x => x.FirstOrDefault()).ToList();
        }

        /// <summary>
        /// Builds a full symbol from an id. It uses the cached instrument if there is one,
        /// otherwise splits the id and asks the engine. Returns null if the instrument or its
        /// price-increment data cannot be obtained.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            if (!this.rSymbolsCache.TryGetValue(requestParameters.SymbolId, out var rSymbol))
            {
                // For "ES@CME" the parts are "ES" and "CME", passed in that order to
                // RequestRSymbol. An id without '@' returns null, and parts after a second '@' are
                // ignored.
                var exchangeSymbolPair = requestParameters.SymbolId.Split('@');
                if (exchangeSymbolPair.Length < 2)
                    return null;

                rSymbol = this.RequestRSymbol(exchangeSymbolPair[0], exchangeSymbolPair[1]);
            }

            if (rSymbol == null)
                return null;

            //request priceIncr info: size and string information
            var rPriceIncr = this.RequestPriceIncrInfo(rSymbol.Exchange, rSymbol.Symbol);
            // Price-increment data is required to fill the symbol, so without it no symbol is
            // produced.
            if (rPriceIncr == null)
                return null;

            var msgSymbol = new MessageSymbol(GenerateSymbolId(rSymbol));
            this.FillMsgSymbol(msgSymbol, rSymbol, rPriceIncr);

            //Add tradingSymbol if non-exists
            try
            {
                // When the instrument names a separate trading symbol, resolves it recursively and
                // pushes it to the platform, so it exists alongside the requested one.
                if(!string.IsNullOrEmpty(rSymbol.TradingSymbol))
                {
                    string tradingSymbolId = GenerateSymbolId(rSymbol.TradingSymbol, rSymbol.TradingExchange);
                    MessageSymbol tradingSymbol = this.GetNonFixedSymbol(new GetSymbolRequestParameters() { SymbolId = tradingSymbolId });
                    if (tradingSymbol != null)
                        this.PushMessage(tradingSymbol);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, loggingLevel: LoggingLevel.Error);
            }

            return msgSymbol;
        }

        /// <summary>
        /// Lists the contracts of one product root on one exchange. It returns an empty list when
        /// no exchange is given or the search fails.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            List<MessageSymbolInfo> msgRawSymbols = new List<MessageSymbolInfo>();

            if (string.IsNullOrEmpty(requestParameters.ExchangeId))
                return msgRawSymbols;


            // Matches ProductCode exactly against Root, unlike the substring match on Symbol in
            // SearchSymbols.
            List<com.prideren.rapi.SearchTerm> searchList = new List<com.prideren.rapi.SearchTerm>()
            {
                new com.prideren.rapi.SearchTerm(com.prideren.rapi.SearchField.ProductCode, com.prideren.rapi.SearchOperator.Equals, requestParameters.Root, true)
            };

            ResponseWaiter<com.prideren.rapi.InstrumentSearchInfo> instrumentSearchInfoWaiter = new ResponseWaiter<com.prideren.rapi.InstrumentSearchInfo>(Interlocked.Increment(ref this.requestId));
            this.responcesCache[instrumentSearchInfoWaiter.RequestId] = instrumentSearchInfoWaiter;

            this.oEngine.searchInstrument(requestParameters.ExchangeId, new ReadOnlyCollection<com.prideren.rapi.SearchTerm>(searchList), instrumentSearchInfoWaiter.RequestId);
            // Waits up to 15 seconds with no cancellation token. Unlike SearchSymbols, this search
            // is not serialized by searchSymbolsRequestLockObject.
            var result = instrumentSearchInfoWaiter.WaitForResponse(TimeSpan.FromSeconds(15));
            this.responcesCache.TryRemove(instrumentSearchInfoWaiter.RequestId, out var _);
            if (!result)
                return msgRawSymbols;

            if (instrumentSearchInfoWaiter.Response == null)
                return msgRawSymbols;

            foreach (var instrument in instrumentSearchInfoWaiter.Response.Instruments)
            {
                if (this.allowedExchanges.Contains(instrument.Exchange))
                {
                    var msgSymbol = new MessageSymbolInfo(GenerateSymbolId(instrument));
                    FillSymbolInfo(msgSymbol, instrument);

                    // Only futures are kept here, while SearchSymbols keeps every classified type.
                    // The expiry rule is the same: a one-day cutoff unless
                    // displayExpiredFutureContracts is set.
                    if (msgSymbol.SymbolType == SymbolType.Futures)
                    {
                        if (!this.displayExpiredFutureContracts)
                        {
                            if (msgSymbol.ExpirationDate <= DateTime.UtcNow.AddDays(-1))
                                continue;
                        }

                        // Cached under the same id as in SearchSymbols, so either search can prime
                        // GetNonFixedSymbol.
                        this.rSymbolsCache[msgSymbol.Id] = instrument;
                        msgRawSymbols.Add(msgSymbol);
                    }
                }
            }

            // Deduplicates by Id and keeps the first occurrence, the same way SearchSymbols does.
            return msgRawSymbols.GroupBy(x => x.Id).Select(x => x.FirstOrDefault()).ToList();
        }
    }
}
