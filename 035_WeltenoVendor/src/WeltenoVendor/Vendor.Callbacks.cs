/*
 * Handles callbacks from the market-data and order-management client and turns them either into
 * answers for pending requests or into platform messages. Request replies are matched by context
 * to a waiter in responcesCache. Single replies store Response and set isFinish, while bar and
 * tick history collect items into a list until the replay callback marks the waiter finished.
 * Streaming prices are dropped unless the symbol is subscribed, then sent through PushMessage as
 * quotes, trades and day-bar fields. Depth data fans out through level2AliasMap, and any symbol in
 * stopGenerateLeve2FromLevel1SymbolIds stops getting depth built from best bid and ask.
 * Order-by-order books are rebuilt per symbol, with updates queued until the rebuild-complete
 * callback drains them.
 */
using com.prideren.omne.om;
using com.prideren.rapi;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;

namespace WeltenoVendor;

public sealed partial class WeltenoVendor : Vendor
{
    /// <summary>
    /// Completes a reference-data request: the waiter is found by the reply's context, and the type
    /// pattern ignores a waiter created for a different reply type; Response is assigned before the
    /// finish flag is raised.
    /// </summary>
    private void OCallbacks_RefDataRecieved(RefDataInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<RefDataInfo> w)
        {
            w.Response = obj;
            w.isFinish = true;
        }
    }

    /// <summary>
    /// Same context lookup as the reference-data callback, completing a waiter that expects an
    /// option list.
    /// </summary>
    private void OCallbacks_OptionListRecieved(OptionListInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<OptionListInfo> w)
        {
            w.Response = obj;
            w.isFinish = true;
        }
    }

    /// <summary>
    /// Completes a waiter for instruments listed under an underlying, matched by the reply's
    /// context and by waiter type.
    /// </summary>
    private void OCallbacks_InstrumentByUnderlyingRecieved(InstrumentByUnderlyingInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<InstrumentByUnderlyingInfo> w)
        {
            w.Response = obj;
            w.isFinish = true;
        }
    }

    /// <summary>
    /// Completes a waiter for a binary contract list, matched by context and waiter type.
    /// </summary>
    private void OCallbacks_BinaryContractListRecieved(BinaryContractListInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<BinaryContractListInfo> w)
        {
            w.Response = obj;
            w.isFinish = true;
        }
    }

    /// <summary>
    /// Completes a price-increment request in a single step, like the other single-reply callbacks.
    /// </summary>
    private void OCallbacks_PriceIncrUpdateRecieved(PriceIncrInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<PriceIncrInfo> w)
        {
            w.Response = obj;
            w.isFinish = true;
        }
    }

    /// <summary>
    /// Adds one history bar to the waiter's list and leaves it unfinished. The list must already
    /// exist on the waiter, and the bar-replay callback is what ends the request.
    /// </summary>
    private void OCallbacks_BarRecieved(BarInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<List<BarInfo>> w)
        {
            w.Response.Add(obj);
        }
    }

    /// <summary>
    /// Ends a bar-history request. Any non-zero code is logged, but a code of 7 still does not mark
    /// failure, so the caller gets whatever bars were collected; every other non-zero code sets
    /// isFailed.
    /// </summary>
    private void OCallbacks_BarReplayRecieved(BarReplayInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<List<BarInfo>> w)
        {
            if (obj.RpCode != 0)
            {
                Core.Instance.Loggers.Log("Welteno bar history loading error: " + OMErrors.OMgetErrorDesc(obj.RpCode));
                w.isFailed = obj.RpCode != 7;
            }

            w.isFinish = true;
        }
    }

    /// <summary>
    /// Sends trade prints along one of three paths by callback type: a snapshot becomes day-bar
    /// last fields, a live update becomes a Last tick, and history is collected for a pending tick
    /// request.
    /// </summary>
    private void OCallbacks_TradePrintRecieved(TradeInfo obj)
    {
        switch (obj.CallbackType)
        {
            case CallbackType.Image:
                {
                    string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
                    // A print is used only when the symbol has a current subscription with the
                    // same context, so replies tied to an older subscription context are dropped.
                    if (!this.currentSubscribtionFlags.TryGetValue(symbolId, out SubscribtionInfo sInfo)
                        || sInfo.Context != obj.Context)
                        break;

                    // A NaN price means there is no last trade to report, so nothing is pushed.
                    if (Double.IsNaN(obj.Price))
                        return;

                    // Interpret request response as DayBar because we need update Last, LastSize
                    var dayBar = new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
                    {
                        Last = obj.Price,
                        LastSize = obj.Size,
                    };

                    base.PushMessage(dayBar);
                    break;
                }
            case CallbackType.Update:
                {
                    string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
                    // Uses the same subscription and context check as the snapshot branch.
                    if (!this.currentSubscribtionFlags.TryGetValue(symbolId, out SubscribtionInfo sInfo)
                        || sInfo.Context != obj.Context)
                        break;

                    if (Double.IsNaN(obj.Price))
                        return;

                    // Welteno sometime can send Last trades with same time from FindTick() request. To prevent that happen let inscrise time
                    long ticks = DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs).Ticks;
                    // Keeps tick times strictly increasing per symbol. For example, if the cached
                    // value is 1000 ticks and the print also maps to 1000 or to 999, it is sent at
                    // 1001 and 1001 is cached.
                    if (lastTimeCache.TryGetValue(symbolId, out var lastTime) && lastTime >= ticks)
                        ticks = lastTime + 1;

                    lastTimeCache[symbolId] = ticks;
                    // Casting the price through decimal rounds it to 15 significant digits, which
                    // removes binary noise such as 1.1000000000000001 before the double is stored.
                    var last = new TradingPlatform.BusinessLayer.Last(symbolId, (double)(decimal)obj.Price, obj.Size, new DateTime(ticks, DateTimeKind.Utc))
                    {
                        AggressorFlag = GetAggressotFlag(obj.AggressorSide),
                    };

                    // When an in-memory storage is registered for the symbol, the tick is also
                    // kept there, then pushed to the platform.
                    if (lastStorages.TryGetValue(symbolId, out var memory))
                        memory.Put(last);

                    base.PushMessage(last);
                    break;
                }
            case CallbackType.History:
                // History prints join the pending tick-history list, and the trade-replay callback
                // finishes that request.
                if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
                    && waiter is ResponseWaiter<List<TradeInfo>> w
                )
                {
                    w.Response.Add(obj);
                }
                break;
        }
    }

    /// <summary>
    /// Ends a tick-history request. A non-zero code is only logged, and the waiter is marked
    /// finished either way.
    /// </summary>
    private void OCallbacks_TradeReplayRecieved(TradeReplayInfo obj)
    {
        if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
            && waiter is ResponseWaiter<List<TradeInfo>> w)
        {
            if (obj.RpCode != 0)
            {
                Core.Instance.Loggers.Log("Welteno tick history loading error: " + OMErrors.OMgetErrorDesc(obj.RpCode));
            }

            w.isFinish = true;
        }
    }

    /// <summary>
    /// Updates the bid side of the cached best quote and keeps the ask from the previous quote.
    /// With no earlier quote the ask side is NaN.
    /// </summary>
    private void OCallbacks_BestBidQuoteRecieved(BidInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        this.lastQuotesCache.TryGetValue(symbolId, out var currentQuote);
        var curQuote = new TradingPlatform.BusinessLayer.Quote(
            symbolId,
            bid: obj.Price,
            bidSize: obj.Size,
            ask: (currentQuote == null) ? Double.NaN : currentQuote.Ask,
            askSize: (currentQuote == null) ? Double.NaN : currentQuote.AskSize,
            time: DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs));

        // Stores the merged quote so the next ask-only update can carry this bid forward.
        this.lastQuotesCache[symbolId] = curQuote;
        base.PushMessage(curQuote);

        // Until real depth has arrived for the symbol, a one-level book line with the
        // GENERATED_FROM_LEVEL1 id is built from the best bid.
        if (!this.stopGenerateLeve2FromLevel1SymbolIds.Contains(symbolId))
            base.PushMessage(new Level2Quote(QuotePriceType.Bid, symbolId, GENERATED_FROM_LEVEL1, curQuote.Bid, curQuote.BidSize, curQuote.Time)
            {
                NumberOrders = obj.NumOrders
            });
    }

    /// <summary>
    /// Mirror of the bid handler: updates the ask side and carries the cached bid and bid size
    /// forward, or uses NaN when no quote is cached.
    /// </summary>
    private void OCallbacks_BestAskQuoteRecieved(AskInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        this.lastQuotesCache.TryGetValue(symbolId, out var currentQuote);
        var curQuote = new TradingPlatform.BusinessLayer.Quote(
            symbolId,
            bid: (currentQuote == null) ? Double.NaN : currentQuote.Bid,
            bidSize: (currentQuote == null) ? Double.NaN : currentQuote.BidSize,
            ask: obj.Price,
            askSize: obj.Size,
            DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs));

        this.lastQuotesCache[symbolId] = curQuote;
        base.PushMessage(curQuote);

        if (!this.stopGenerateLeve2FromLevel1SymbolIds.Contains(symbolId))
            base.PushMessage(new Level2Quote(QuotePriceType.Ask, symbolId, GENERATED_FROM_LEVEL1, curQuote.Ask, curQuote.AskSize, curQuote.Time)
            {
                NumberOrders = obj.NumOrders
            });
    }

    /// <summary>
    /// Handles a combined best bid and ask. The pair is ignored when its two halves carry different
    /// contexts.
    /// </summary>
    private void OCallbacks_BestBidAskQuoteRecieved(BidInfo arg1, AskInfo arg2)
    {
        if (arg1.Context != arg2.Context)
        {
            return;
        }

        string symbolId = GenerateSymbolId(arg1.Symbol, arg1.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;


        // The time is the later of the two whole-second stamps, with no microseconds added. For
        // example, bid at 100 s and ask at 101 s give a quote time of 101 s.
        var curQuote = new TradingPlatform.BusinessLayer.Quote(
            symbolId,
            bid: arg1.Price,
            bidSize: arg1.Size,
            ask: arg2.Price,
            askSize: arg2.Size,
            time: DateTimeOffset.FromUnixTimeSeconds(Math.Max(arg1.Ssboe, arg2.Ssboe)).UtcDateTime);

        this.lastQuotesCache[symbolId] = curQuote;
        base.PushMessage(curQuote);

        // Sends both synthesized book lines together as one DOM snapshot, unless real depth has
        // already taken over for the symbol.
        if (!this.stopGenerateLeve2FromLevel1SymbolIds.Contains(symbolId))
            base.PushMessage(new TradingPlatform.BusinessLayer.DOMQuote(curQuote.SymbolId, curQuote.Time)
            {
                Asks = new() { new Level2Quote(QuotePriceType.Ask, symbolId, GENERATED_FROM_LEVEL1, curQuote.Ask, curQuote.AskSize, curQuote.Time) },
                Bids = new() { new Level2Quote(QuotePriceType.Bid, symbolId, GENERATED_FROM_LEVEL1, curQuote.Bid, curQuote.BidSize, curQuote.Time) }
            });
    }

    /// <summary>
    /// Each session-statistic callback pushes a DayBar with only its own field set, so the platform
    /// merges the fields one at a time.
    /// </summary>
    private void OCallbacks_OpenPriceRecieved(OpenPriceInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        base.PushMessage(new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
        {
            Open = obj.Price
        });
    }

    private void OCallbacks_HighPriceRecieved(HighPriceInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        base.PushMessage(new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
        {
            High = obj.Price
        });
    }

    private void OCallbacks_LowPriceRecieved(LowPriceInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        base.PushMessage(new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
        {
            Low = obj.Price
        });
    }

    /// <summary>
    /// The close price from this callback is sent as the previous close.
    /// </summary>
    private void OCallbacks_ClosePriceRecieved(ClosePriceInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        base.PushMessage(new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
        {
            PreviousClose = obj.Price
        });
    }

    /// <summary>
    /// The settlement price is sent as the previous settlement price.
    /// </summary>
    private void OCallbacks_SettlementPriceRecieved(SettlementPriceInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        base.PushMessage(new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
        {
            PrevSettlementPrice = obj.Price
        });
    }

    private void OCallbacks_OpenInterestRecieved(OpenInterestInfo obj)
    {
        // Open interest is ignored unless the quantity flag says the quantity field is valid.
        if (!obj.QuantityFlag)
            return;

        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        base.PushMessage(new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
        {
            OpenInterest = obj.Quantity
        });
    }

    /// <summary>
    /// Sends the cumulative traded volume as the day volume.
    /// </summary>
    private void OCallbacks_TradeVolumeRecieved(TradeVolumeInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        base.PushMessage(new DayBar(symbolId, DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs))
        {
            Volume = obj.TotalVolume
        });
    }

    /// <summary>
    /// Handles a full depth snapshot. An error code is logged and nothing is published.
    /// </summary>
    private void OCallbacks_LimitOrderBookRecieved(OrderBookInfo obj)
    {
        if (obj.RpCode != 0)
        {
            Core.Instance.Loggers.Log("Get level2 error: " + OMErrors.OMgetErrorDesc(obj.RpCode));
            return;
        }

        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        // A feed symbol can map to several platform symbol ids. Each one is marked so best quotes
        // stop building depth, and each gets its own DOM built from the snapshot.
        if (this.level2AliasMap.TryGetValue(symbolId, out var targetIds))
        {
            foreach (var targetId in targetIds)
            {
                this.stopGenerateLeve2FromLevel1SymbolIds.Add(targetId);

                var respMsg = CreateDom(obj, targetId);
                base.PushMessage(respMsg);
            }
        }
    }

    /// <summary>
    /// Bid depth updates are converted once per mapped platform symbol, all with the same
    /// timestamp. A symbol with no alias entry produces no output.
    /// </summary>
    private void OCallbacks_BidQuoteRecieved(BidInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        DateTime time = DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs);
        if (this.level2AliasMap.TryGetValue(symbolId, out var targetIds))
        {
            foreach (var targetId in targetIds)
            {
                var respMsg = CreateLevel(obj, targetId, time);
                base.PushMessage(respMsg);
            }
        }
    }

    /// <summary>
    /// Ask depth updates fan out to each mapped platform symbol in the same way as bids.
    /// </summary>
    private void OCallbacks_AskQuoteRecieved(AskInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (!this.HasSubscriptions(symbolId))
            return;

        DateTime time = DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs);
        if (this.level2AliasMap.TryGetValue(symbolId, out var targetIds))
        {
            foreach (var targetId in targetIds)
            {
                var respMsg = CreateLevel(obj, targetId, time);
                base.PushMessage(respMsg);
            }
        }
    }

    /// <summary>
    /// Applies one order-by-order book message. Each mapped target is marked so best quotes stop
    /// building depth; with no alias entry the target set is empty, so the book is still kept but
    /// nothing is published.
    /// </summary>
    private void OCallbacks_DboRecieved(DboInfo obj)
    {
        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        this.level2AliasMap.TryGetValue(symbolId, out HashSet<string> targetIds);
        targetIds ??= [];
        foreach (var targetId in targetIds)
            this.stopGenerateLeve2FromLevel1SymbolIds.Add(targetId);

        DateTime time = DateTimeOffset.FromUnixTimeSeconds(obj.Ssboe).UtcDateTime.AddMicroseconds(obj.Usecs);
        // Only the sell side maps to Ask; any other side value is treated as a bid.
        QuotePriceType pType = (obj.Side == Constants.BUY_SELL_TYPE_SELL) ? QuotePriceType.Ask : QuotePriceType.Bid;
        DboInfo copyMbo = obj;

        #region Rebuilding algorithm with limited book updates queue

        // 1) The client establishes a connection with the gateway.
        // 2) The client subscribes to the data feed for its symbol universe.
        // 3) The client can now build an order book by using the following two steps.
        //  a. The client requests the current order book for an instrument via the MarketDataUpdate template; the response to this request is a set of DBO messages with update type Image.
        // 
        // Messages that the client receives between when it makes the request and when it receives those DBO messages are referred to as anomalies, because they cannot be processed in the usual way.
        // In this case, the anomalies should be written to a FIFO queue. This queue should be serviced when the gateway completes its response so that the client can catch up on a “missed” messages that it received during this response period. 
        //  b. Once the client has received DBO messages with update type Image for the instrument, it flushes the queue and starts to process subsequent DBO messages in its standard manner.
        // 4) From now on, the client rebuilds its order book using DBO messages with subsequent update types (New, Change, and Delete).
        #endregion

        try
        {
            // Creates the per-symbol rebuild state on first use. It starts with an empty book and
            // the rebuild not yet complete.
            WeltenoVendor.DBORebuildingState rebuildingState = null;
            if (!mboRebuildStateBySymbol.TryGetValue(symbolId, out rebuildingState))
                mboRebuildStateBySymbol[symbolId] = rebuildingState = new WeltenoVendor.DBORebuildingState();

            // When a symbol id is pending a full-book request, the whole stored book is published
            // to it as one DOM before this message is applied, and the pending id is then cleared
            // so this happens only once.
            if (!string.IsNullOrEmpty(rebuildingState.RequestDOMMessageForSymbol))
            {
                stopGenerateLeve2FromLevel1SymbolIds.Add(rebuildingState.RequestDOMMessageForSymbol);
                var rebuildedDOM = new TradingPlatform.BusinessLayer.DOMQuote(rebuildingState.RequestDOMMessageForSymbol, time);
                foreach (var dbo in rebuildingState.DBOOrderBook.Values)
                {
                    QuotePriceType pType1 = (dbo.Side == Constants.BUY_SELL_TYPE_SELL) ? QuotePriceType.Ask : QuotePriceType.Bid;
                    DateTime time1 = DateTimeOffset.FromUnixTimeSeconds(dbo.Ssboe).UtcDateTime.AddMicroseconds(dbo.Usecs);

                    if (pType1 == QuotePriceType.Bid)
                        rebuildedDOM.Bids.Add(new Level2Quote(pType1, rebuildingState.RequestDOMMessageForSymbol, dbo.ExchOrdId, dbo.Price, dbo.Size, time1)
                        {
                            Closed = false,
                            Priority = long.TryParse(dbo.Priority, CultureInfo.InvariantCulture, out long p) ? p : 0,
                        });
                    else
                        rebuildedDOM.Asks.Add(new Level2Quote(pType1, rebuildingState.RequestDOMMessageForSymbol, dbo.ExchOrdId, dbo.Price, dbo.Size, time1)
                        {
                            Closed = false,
                            Priority = long.TryParse(dbo.Priority, CultureInfo.InvariantCulture, out long p) ? p : 0,
                        });
                }

                base.PushMessage(rebuildedDOM);
                rebuildingState.RequestDOMMessageForSymbol = null;
            }

            // After the rebuild is complete, New, Delete and Change messages change the stored
            // book by exchange order id and publish one level line per target.
            if (rebuildingState.DBORebuildCompleted)
            {
                // Update local book

                if (copyMbo.DboUpdateType == DboUpdateType.New)
                {
                    // A New message for an id already in the book is logged and dropped, so the
                    // book keeps the first entry.
                    if (rebuildingState.DBOOrderBook.ContainsKey(copyMbo.ExchOrdId))
                    {
                        Core.Instance.Loggers.Log("Welteno->DboRecieved DBO (New) error - already exists");
                    }
                    else
                    {
                        rebuildingState.DBOOrderBook.Add(copyMbo.ExchOrdId, copyMbo);
                        foreach (var targetId in targetIds)
                            base.PushMessage(new Level2Quote(pType, targetId, obj.ExchOrdId, obj.Price, obj.Size, time)
                            {
                                Closed = false,
                                Priority = long.TryParse(obj.Priority, CultureInfo.InvariantCulture, out long p) ? p : 0,
                            });
                    }
                }

                if (copyMbo.DboUpdateType == DboUpdateType.Delete)
                {
                    // A Delete for an unknown id is only logged. A known id is removed and
                    // published as a closed line.
                    if (!rebuildingState.DBOOrderBook.ContainsKey(copyMbo.ExchOrdId))
                    {
                        Core.Instance.Loggers.Log("Welteno->DboRecieved DBO (Delete) error - not found");
                    }
                    else
                    {
                        rebuildingState.DBOOrderBook.Remove(copyMbo.ExchOrdId);
                        foreach (var targetId in targetIds)
                            base.PushMessage(new Level2Quote(pType, targetId, obj.ExchOrdId, obj.Price, obj.Size, time)
                            {
                                Closed = true,
                            });
                    }
                }

                if (copyMbo.DboUpdateType == DboUpdateType.Change)
                {
                    // A Change for an unknown id is logged. A known id has its stored entry
                    // replaced by this message, and the line is republished with the new price and
                    // size.
                    if (!rebuildingState.DBOOrderBook.ContainsKey(copyMbo.ExchOrdId))
                    {
                        Core.Instance.Loggers.Log("Welteno->DboRecieved DBO (Change) error - not found");
                    }
                    else
                    {
                        rebuildingState.DBOOrderBook.Remove(copyMbo.ExchOrdId);
                        rebuildingState.DBOOrderBook.Add(copyMbo.ExchOrdId, copyMbo);
                        foreach (var targetId in targetIds)
                            base.PushMessage(new Level2Quote(pType, targetId, obj.ExchOrdId, obj.Price, obj.Size, time)
                            {
                                Closed = false,
                                Priority = long.TryParse(obj.Priority, CultureInfo.InvariantCulture, out long p) ? p : 0,
                            });
                    }
                }
            }
            else
            {
                // Before the rebuild completes, live updates are queued in arrival order and
                // replayed later, while snapshot entries go straight into the book and are
                // published.
                if (copyMbo.CallbackType == CallbackType.Update)
                    rebuildingState.DBOUpdatesQueue.Enqueue(copyMbo);
                else
                {
                    // A snapshot entry whose order id is already in the book is logged and
                    // skipped.
                    if (rebuildingState.DBOOrderBook.ContainsKey(copyMbo.ExchOrdId))
                    {
                        Core.Instance.Loggers.Log("Welteno->DboRecieved error - DBO (image) with same ord id already exists in book");
                    }
                    else
                    {
                        rebuildingState.DBOOrderBook.Add(copyMbo.ExchOrdId, copyMbo);
                        foreach (var targetId in targetIds)
                            base.PushMessage(new Level2Quote(pType, targetId, obj.ExchOrdId, obj.Price, obj.Size, time)
                            {
                                Closed = false,
                                Priority = long.TryParse(obj.Priority, CultureInfo.InvariantCulture, out long p) ? p : 0,
                            });
                    }
                }
            }
        }
        catch (Exception exc)
        {
            // Exceptions are logged and not rethrown, so one bad message does not break the
            // callback stream.
            Core.Instance.Loggers.Log(exc, "Welteno->DboRecieved");
        }
    }

    /// <summary>
    /// Marks the end of an order-book rebuild. It clears the synthesized book for each mapped
    /// target, then replays the updates queued while the snapshot was loading.
    /// </summary>
    private void OCallbacks_DboBookRebuildRecieved(DboBookRebuildInfo obj)
    {
        if (obj.RpCode != 0)
        {
            Core.Instance.Loggers.Log("Get level2 error: " + OMErrors.OMgetErrorDesc(obj.RpCode));
            return;
        }

        string symbolId = GenerateSymbolId(obj.Symbol, obj.Exchange);
        if (this.level2AliasMap.TryGetValue(symbolId, out var targetIds))
        {
            foreach (var targetId in targetIds)
            {
                this.stopGenerateLeve2FromLevel1SymbolIds.Add(targetId);
                // This is imitation set empty DOM for triggering GenerateQuotesFomLevel2
                // because if we not show visual orders to user for this instrument
                // and we have order that was placed on current DOM - calculation PnL will return 0
                base.PushMessage(new Level2Quote(QuotePriceType.Ask, targetId, GENERATED_FROM_LEVEL1, Double.NaN, Double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow) { Closed = true });
                base.PushMessage(new Level2Quote(QuotePriceType.Bid, targetId, GENERATED_FROM_LEVEL1, Double.NaN, Double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow) { Closed = true });
            }
        }

        if (mboRebuildStateBySymbol.TryGetValue(symbolId, out WeltenoVendor.DBORebuildingState state))
        {
            int queueCount = state.DBOUpdatesQueue.Count;
            // The completion flag is set before the drain, so each replayed message takes the
            // completed path instead of being queued again. For example, three queued updates are
            // applied to the book in order.
            state.DBORebuildCompleted = true;
            if (queueCount > 0)
            {
                while (state.DBOUpdatesQueue.Count > 0)
                {
                    var dbo = state.DBOUpdatesQueue.Dequeue();
                    this.OCallbacks_DboRecieved(dbo);
                }
                state.DBOUpdatesQueue.Clear();
            }
        }
    }

    /// <summary>
    /// Account lists are matched to a fixed context constant rather than to the reply's own
    /// context.
    /// </summary>
    private void OCallbacks_AccountListRecieved(AccountListInfo obj)
    {
        if (responcesCache.TryGetValue(ACCOUNTS_LIST_CONTEXT, out var waiter)
            && waiter is ResponseWaiter<AccountListInfo> w)
        {
            w.Response = obj;
            w.isFinish = true;
        }
    }
}
