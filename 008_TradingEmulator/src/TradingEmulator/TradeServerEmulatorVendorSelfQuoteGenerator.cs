/*
 * Emulates a trading server that produces its own quotes and feeds them to the platform as if they
 * came from a vendor. Connect opens a candle history store in the temp folder, and OnConnected
 * loads the day bars and starts a long-running background loop that calls
 * DelayMainSimulationLoopProcess and then MainSimulationLoopProcess until Disconnect cancels it.
 * Incoming quote holders go through ProcessNewDom: last trades, mark prices and DOM snapshots are
 * each saved through the abstract save hooks and fed to the day-bar generator. They are pushed
 * only for symbols that have a matching subscription. ProcessClearing runs a symbol's clearing
 * manager against its positions and orders, pushes the resulting messages and feeds any extra DOMs
 * back into the same pipeline.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using EmulatorBasedHelper;
using TradingEmulator.Clearing;
using TradingEmulator.TradingSimulationWithExternalSorce;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator;

public abstract class TradeServerEmulatorVendorSelfQuoteGenerator : TradeServerEmulatorVendorBase
{
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        ConnectionResult result = base.Connect(connectRequestParameters);

        if (result.State != ConnectionState.Success)
        {
            return result;
        }

        // The store lives in a fixed file name under PathToTempFolder and is created only after
        // the base connection succeeds; Disconnect disposes it and sets it to null.
        historyStorage = HistoryStorage.Create(Path.Combine(PathToTempFolder, $"candles.db"));

        return ConnectionResult.CreateSuccess(string.Empty, null);
    }

    private CancellationTokenSource? _mainEmulatorLoopCancellationToken;

    protected CancellationTokenSource? MainEmulatorLoopCancellationToken
    {
        get => _mainEmulatorLoopCancellationToken;
        private set => _mainEmulatorLoopCancellationToken = value;
    }

    /// <summary>
    /// Keyed by symbol id; ProcessClearing does nothing for a symbol that has no entry here.
    /// </summary>
    protected readonly ConcurrentDictionary<string, ClearingManagerBase> clearingManagers = new();

    /// <summary>
    /// Created in the constructor, loaded with snapshot day bars in OnConnected, updated by every
    /// level 1 and last quote, and read when a symbol is subscribed.
    /// </summary>
    protected readonly TradeServerEmulatorLazyDayBarGenerator dayBarMessageCreator;

    private HistoryStorage? _historyStorage;

    protected HistoryStorage? historyStorage
    {
        get => _historyStorage;
        private set => _historyStorage = value;
    }


    /// <summary>
    /// Called once per loop iteration, after the delay step; the loop checks the token only between
    /// calls, so implementations must return on cancellation for the loop to end.
    /// </summary>
    protected abstract void MainSimulationLoopProcess(CancellationToken token);

    protected abstract void DelayMainSimulationLoopProcess(CancellationToken token);

    public TradeServerEmulatorVendorSelfQuoteGenerator()
    {
        dayBarMessageCreator = new TradeServerEmulatorLazyDayBarGenerator();
    }

    public override void OnConnected(CancellationToken token)
    {
        base.OnConnected(token);

        dayBarMessageCreator.Initialize(dataSource.SnapshotData.DayBars);

        // A new source is made on every connection, and its token is the one Disconnect cancels.
        MainEmulatorLoopCancellationToken = new CancellationTokenSource();

        var token1 = MainEmulatorLoopCancellationToken!.Token;

        // LongRunning requests a dedicated thread; passing the token to StartNew also stops the
        // task from starting if it was already cancelled.
        Task.Factory.StartNew(() =>
        {
            while (true)
            {
                if (token1.IsCancellationRequested)
                {
                    break;
                }

                // The token is checked again after the delay, so a cancellation during the wait
                // skips the main step.
                DelayMainSimulationLoopProcess(token1);

                if (token1.IsCancellationRequested)
                {
                    break;
                }

                MainSimulationLoopProcess(token1);
            }
        }, token1, TaskCreationOptions.LongRunning, TaskScheduler.Default);
    }

    public override void Disconnect()
    {
        // Signals the loop, which stops at its next token check; the storage is then released and
        // cleared so a later Connect starts a fresh one.
        MainEmulatorLoopCancellationToken?.Cancel();

        if (historyStorage != null)
        {
            historyStorage.Dispose();
            historyStorage = null;
        }

        base.Disconnect();
    }

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        base.SubscribeSymbol(parameters);

        // Sends the current day bar for the symbol right away, if the generator has one, so a new
        // subscriber does not wait for the next quote.
        DayBar? bar = dayBarMessageCreator.GetDayBar(parameters.SymbolId);

        if (bar != null)
        {
            PushMessage(bar);
        }
    }

    #region Processing NEW quotes Pipeline

    /// <summary>
    /// Only the first non-null part is handled, in the order Last, Mark, Dom; a holder carrying
    /// both a Last and a Dom sends only the Last.
    /// </summary>
    protected void ProcessNewDom(QuotesHolder item)
    {
        if (item.Last != null)
        {
            SendLast(item.Last);
            return;
        }

        if (item.Mark != null)
        {
            // Marks are stored whether or not anyone is subscribed, but pushed only to subscribed
            // symbols.
            SaveMarkToDb(item.Mark);

            if (subscribedMarkSymbols.Contains(item.Mark.SymbolId))
            {
                PushMessage(item.Mark);
            }

            return;
        }

        if (item.Dom == null)
        {
            return;
        }

        // Level 1 is derived from the DOM and always goes through SendLevel1; level 2 is pushed
        // only when subscribed, while PushNewDom receives every DOM.
        Quote q1 = item.Dom.GetGeneratedQuotesLevel1();

        SendLevel1(q1);

        if (subscribedLevel2Symbols.Contains(item.Dom.SymbolId))
        {
            PushMessage(item.Dom.GetGeneratedQuotesLevel2());
        }

        PushNewDom(item.Dom);
    }

    #endregion

    #region Clearing

    protected void ProcessClearing(DomWrapper subject)
    {
        // All three lookups must succeed, meaning a clearing manager, positions and orders for the
        // symbol; otherwise the update is skipped without a message.
        if (!clearingManagers.TryGetValue(subject.SymbolId, out ClearingManagerBase? clearingManager))
        {
            return;
        }

        if (!symbolPositionHolders.TryGetValue(subject.SymbolId, out var currentPosition))
        {
            return;
        }

        if (!orderHolders.TryGetValue(subject.SymbolId, out var account))
        {
            return;
        }

        List<DomWrapper> domAppendix = new List<DomWrapper>();
        foreach (Message message in clearingManager.낿(subject, currentPosition.Values, account,
                     domAppendix))
        {
            PushMessage(message);
        }

        // DOMs collected during clearing are run through the normal quote pipeline after all
        // clearing messages have been pushed.
        foreach (DomWrapper dom in domAppendix)
        {
            ProcessNewDom(new QuotesHolder { Dom = dom });
        }
    }

    #endregion

    #region Processing methods

    protected override void SendLevel1(Quote quote)
    {
        // Records this as the symbol's latest quote before it is saved or pushed.
        lastQuote[quote.SymbolId] = quote;
        SaveQuote1ToDb(quote);
        dayBarMessageCreator.UpdateByQuote(quote);

        if (crossRatesHolder != null &&
            dataSource.MessageSymbolDictionary.TryGetValue(quote.SymbolId, out MessageSymbol? symbol))
        {
            if (symbol.SymbolType == SymbolType.Forex || symbol.SymbolType == SymbolType.Crypto)
            {
                // Forex and crypto quotes update the cross rate with the mid price, for example a
                // bid of 1.1000 and an ask of 1.1002 give 1.1001.
                crossRatesHolder.UpdateCrossPrice(symbol.ProductAssetId, symbol.QuotingCurrencyAssetID,
                    (quote.Bid + quote.Ask) / 2);
            }
        }

        if (subscribedLevel1Symbols.Contains(quote.SymbolId))
        {
            PushMessage(quote);
        }
    }

    /// <summary>
    /// Pushes the trade only to subscribed symbols, but always saves it and updates the day bar.
    /// </summary>
    protected override void SendLast(Last l)
    {
        if (subscribedLevelLastSymbols.Contains(l.SymbolId))
        {
            PushMessage(l);
        }

        SaveQuote3ToDb(l);
        dayBarMessageCreator.UpdateByQuote(l);
    }

    #endregion

    #region SaveToDb Methods

    /// <summary>
    /// Persistence hooks are called for every quote that reaches the pipeline, whether or not it is
    /// subscribed.
    /// </summary>
    protected abstract void SaveQuote1ToDb(Quote q1);

    protected abstract void SaveQuote3ToDb(Last q3);

    protected abstract void SaveMarkToDb(Mark mark);

    #endregion
}
