using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorReversal;

/// <summary>
/// Represents an implementation of history processor reversal.
/// </summary>
public class HistoryProcessorReversal : HistoryProcessor
{
    #region Static constructors

    /// <summary>
    /// Static constructor.
    /// </summary>
    static HistoryProcessorReversal()
    {
        // A static constructor runs once, before the first instance is created or any static
        // member is used.
        냭.AssemblyTrustChecker.EnsureSafe(typeof(Core).Assembly.Location);
        냭.AssemblyTrustChecker.EnsureSafe(typeof(HistoryProcessorReversal).Assembly.Location);
        냭.AssemblyRelationChecker.EnsureRelated(typeof(Core).Assembly, typeof(HistoryProcessorReversal).Assembly);
    }

    #endregion Static constructors

    #region fields

    /// <summary>
    /// Stores internal processor parameter - step.
    /// </summary>
    private int step;

    /// <summary>
    /// Stores internal processor parameter - reversal step.
    /// </summary>
    private int reversalStep;

    /// <summary>
    /// Stores internal processor parameter - calculation type.
    /// </summary>
    private HistoryProcessorReversalCalculationType calculationType;

    /// <summary>
    /// Stores processor working symbol.
    /// </summary>
    private Symbol symbol;

    /// <summary>
    /// Stores processor working session container.
    /// </summary>
    private ISessionsContainer sessionsContainer;

    /// <summary>
    /// Stores calculation current bar.
    /// </summary>
    private HistoryItemBar currentBar;

    /// <summary>
    /// Stores current session.
    /// </summary>
    private ISession currentSession;

    /// <summary>
    /// Stores current processor state.
    /// </summary>
    private EBarState barsUpdateMode;

    #endregion fields

    /// <summary>
    /// Process information about history aggregation like its settings.
    /// </summary>
    /// <remarks>
    /// <para>
    /// Please note, do not manipulate with external objects in body of this method, as it may be executed in not UI thread context.
    /// </para>
    /// </remarks>
    /// <returns>Collection of parameters of this history aggregation.</returns>
    public static HistoryAggregation GetInfo()
    {
        // These are the default settings offered for this bar type: a bar must span 13 ticks
        // before a reversal of 5 ticks can close it, measured by price range.
        return new HistoryAggregationReversal(13, 5, HistoryProcessorReversalCalculationType.PriceRange);
    }

    /// <summary>
    /// This property is related to subscribing for quotes.
    /// </summary>
    public override SubscribeQuoteType? GetSubscribeQuoteType => SubscribeQuoteType.Last;

    /// <summary>
    /// Required method. All initializations for history processor are executed here. Call always before using of processor. Method is called once.
    /// </summary>
    /// <remarks>
    /// <para>
    /// Please note, do not manipulate with external objects in body of this method, as it may be executed in not UI thread context.
    /// </para>
    /// </remarks>
    /// <param name="historyRequestParameters">Information about requested history values.</param>
    public override void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        // Base initialisation runs before the fields are read, so the base processor has the
        // request parameters even if the aggregation check below throws.
        base.Initialize(historyRequestParameters);

        symbol = historyRequestParameters.Symbol;
        sessionsContainer = historyRequestParameters.SessionsContainer;

        // Any aggregation other than HistoryAggregationReversal is rejected here, so step,
        // reversalStep and calculationType are always set once Initialize returns.
        if (historyRequestParameters.Aggregation is HistoryAggregationReversal reversal)
        {
            step = reversal.Length;
            reversalStep = reversal.ReversalLength;
            calculationType = reversal.CalculationType;
        }
        else
        {
            throw new InvalidOperationException("Incorrect HistoryAggregationReversal parameters" + historyRequestParameters.Aggregation.Name);
        }
    }

    /// <summary>
    /// This message handler is called in the loop after creation of connection and subscription calling and processes of all quote messages.
    /// </summary>
    /// <param name="historyHolder">History of items.</param>
    /// <returns>List of new aggregate history items.</returns>
    /// <exception cref="ArgumentNullException">Parameter historyHolder cannot be null</exception>
    /// <exception cref="ArgumentNullException">Parameter historyHolder.History cannot be null</exception>
    /// <exception cref="InvalidOperationException">Aggregation HistoryType must be Last</exception>
    /// <exception cref="InvalidOperationException">Aggregation must be HistoryAggregationTick</exception>
    public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
    {
        #region parameters checking

        ArgumentNullException.ThrowIfNull(historyHolder);
        ArgumentNullException.ThrowIfNull(historyHolder.History);

        // History is built only from Last ticks of a tick aggregation; any other source type stops
        // the load with an exception.
        if (historyHolder.RequestParameters.Aggregation is not HistoryAggregationTick histAgrTick) // fast check of aggregation type and period
        {
            throw new InvalidOperationException("Aggregation must be HistoryAggregationTick");
        }

        if (histAgrTick.HistoryType != HistoryType.Last)
        {
            throw new InvalidOperationException("Aggregation HistoryType must be Last");
        }

        #endregion parameters checking

        var newAggHistory = new List<IHistoryItem>();
        var tickHistory = historyHolder.History;

        // When no bar is open, every bar closed in this pass is new to the caller. If a bar is
        // carried over from an earlier call, the first bar closed here is that carried bar, which
        // the caller already has, so it is not added again.
        bool newBar = currentBar == null;

        foreach (IHistoryItem historyItem in tickHistory)
        {
            // On cancellation the bars closed so far are returned; the open bar is left out of the
            // result.
            if (historyHolder.RequestParameters.CancellationToken.IsCancellationRequested)
            {
                return newAggHistory;
            }

            if (!TryGetValues(historyItem, out double lastPrice, out double lastVolume, out double lastQuoteAssetVolume, out double lastOpenInterest, out double fundingRate))
            {
                continue;
            }

            // A non-null result is a bar that was just closed; the tick itself has already been
            // added to a fresh currentBar.
            var updateResult = UpdateCurrentBar(historyItem.TicksLeft, lastPrice, lastVolume, lastQuoteAssetVolume, lastOpenInterest, fundingRate);
            if (updateResult == null)
            {
                continue;
            }

            if (newBar)
            {
                newAggHistory.Add(updateResult);
            }
            else
            {
                // From here on every closed bar is one this call opened, so later ones are added.
                newBar = true;
            }
        }

        // Attach last bar.
        if (currentBar != null && newBar)
        {
            newAggHistory.Add(currentBar);
        }

        return newAggHistory;
    }

    public override void ProcessQuote(MessageQuote messageQuote)
    {
        ArgumentNullException.ThrowIfNull(messageQuote);

        // Only Last messages carry a price; DayBar and all other types are ignored.
        if (!TryGetValues(messageQuote, out double lastPrice, out double lastVolume, out double lastQuoteAssetVolume, out double lastOpenInterest))
        {
            return;
        }

        // Recorded before the update, because UpdateCurrentBar always leaves currentBar set.
        bool newBar = currentBar == null;
        // Live quotes carry no funding rate, so NaN is passed and the bar's existing funding rate
        // is kept.
        IHistoryItem updateResult = UpdateCurrentBar(messageQuote.Time.Ticks, lastPrice, lastVolume, lastQuoteAssetVolume, lastOpenInterest, double.NaN);

        // Attach last new bar.
        if (newBar)
        {
            // The first live bar is announced as new as soon as it is created.
            OnNewHistoryItem(new HistoryEventArgs { HistoryItem = currentBar });
        }

        // Attach last new bar or update it
        if (updateResult != null)
        {
            OnNewHistoryItem(new HistoryEventArgs { HistoryItem = currentBar });
        }
        else
        {
            OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = currentBar });
        }
    }

    /// <summary>
    /// Adds one tick to currentBar and returns the bar the tick closed, or null. A bar closes when
    /// the trading session changes, or when it spans at least step ticks and price turns back by
    /// reversalStep ticks.
    /// </summary>
    private IHistoryItem UpdateCurrentBar(long ticksLeft, double lastPrice, double lastVolume, double quotedVolume, double openInterest, double fundingRate)
    {
        IHistoryItem result = null;
        // With no sessions container the session is always null, so session changes never close a
        // bar.
        ISession ticksSession = sessionsContainer?.GetSessionForDate(new DateTime(ticksLeft, DateTimeKind.Utc));

        // new day and new bar
        if (currentBar != null && !ReferenceEquals(currentSession, ticksSession))
        {
            result = currentBar;
            currentBar = null;
            barsUpdateMode = EBarState.NoBrokenBarState;
        }

        currentSession = ticksSession;

        // Reversals are tested only once the bar's own range has reached step ticks. With step 13
        // and reversalStep 5, a bar from 100 to 113 ticks high closes when price falls to 108
        // ticks or lower.
        if (currentBar != null && symbol.CalculateTicks(currentBar.Low, currentBar.High) >= step)
        {
            if (calculationType == HistoryProcessorReversalCalculationType.PriceRange)
            {
                // The state records which side broke last. After a break on one side only the
                // opposite side can close the next bar, while the first bar after a reset can
                // break either way.
                switch (barsUpdateMode)
                {
                    case EBarState.NoBrokenBarState:
                        // On a falling bar, a price at least reversalStep ticks above the Low closes
                        // the bar and is treated as a break of the down side.
                        if (currentBar.Close < currentBar.Open && symbol.CalculateTicks(currentBar.Low, lastPrice) >= reversalStep)
                        {
                            result = currentBar;
                            currentBar = null;
                            barsUpdateMode = EBarState.DownRangeBroken;
                        }
                        else
                        {
                            if (currentBar.Close >= currentBar.Open && symbol.CalculateTicks(lastPrice, currentBar.High) >= reversalStep)
                            {
                                result = currentBar;
                                currentBar = null;
                                barsUpdateMode = EBarState.UpRangeBroken;
                            }
                        }

                        break;

                    case EBarState.UpRangeBroken:
                        if (symbol.CalculateTicks(currentBar.Low, lastPrice) >= reversalStep)
                        {
                            result = currentBar;
                            currentBar = null;
                            barsUpdateMode = EBarState.DownRangeBroken;
                        }

                        break;

                    case EBarState.DownRangeBroken:
                        if (symbol.CalculateTicks(lastPrice, currentBar.High) >= reversalStep)
                        {
                            result = currentBar;
                            currentBar = null;
                            barsUpdateMode = EBarState.UpRangeBroken;
                        }

                        break;
                }
            }
            else
            {
                // For any other calculation type the distance must equal reversalStep exactly; a
                // price that jumps past that distance does not close the bar.
                if (symbol.CalculateTicks(currentBar.Low, lastPrice) == reversalStep || symbol.CalculateTicks(lastPrice, currentBar.High) == reversalStep)
                {
                    result = currentBar;
                    currentBar = null;
                }
            }
        }

        if (currentBar == null)
        {
            // The closing tick opens the new bar, so every tick belongs to exactly one bar.
            // TicksRight starts one tick after TicksLeft so the bar always has a width.
            currentBar = new HistoryItemBar
            {
                TicksLeft = ticksLeft,
                TicksRight = ticksLeft + 1,
                Open = lastPrice,
                High = lastPrice,
                Low = lastPrice,
                Close = lastPrice,
                Volume = lastVolume,
                QuoteAssetVolume = quotedVolume,
                Ticks = 1,
                OpenInterest = openInterest,
                FundingRate = fundingRate
            };
        }
        else
        {
            // Max keeps TicksRight from moving back when a tick arrives with an earlier time.
            currentBar.TicksRight = Math.Max(currentBar.TicksRight, ticksLeft);
            currentBar.High = Math.Max(currentBar.High, lastPrice);
            currentBar.Low = Math.Min(currentBar.Low, lastPrice);
            currentBar.Close = lastPrice;
            currentBar.Volume += lastVolume;
            currentBar.QuoteAssetVolume += quotedVolume;
            currentBar.Ticks++;

            // NaN means no value came with this tick, so the last known open interest and funding
            // rate are kept.
            if (!double.IsNaN(openInterest))
            {
                currentBar.OpenInterest = openInterest;
            }

            if (!double.IsNaN(fundingRate))
            {
                currentBar.FundingRate = fundingRate;
            }
        }

        return result;
    }

    /// <summary>
    /// History items never get skipped here; every item yields values and the method always returns
    /// true.
    /// </summary>
    private bool TryGetValues(IHistoryItem historyItem, out double lastPrice, out double lastVolume, out double lastQuoteAssetVolume, out double lastOpenInterest, out double fundingRate)
    {
        lastPrice = historyItem[PriceType.Last];
        lastVolume = historyItem[PriceType.Volume];
        lastQuoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];
        lastOpenInterest = historyItem[PriceType.OpenInterest];
        fundingRate = historyItem[PriceType.FundingRate];

        return true;
    }

    private bool TryGetValues(MessageQuote message, out double lastPrice, out double lastVolume, out double lastQuoteAssetVolume, out double openInterest)
    {
        // These defaults apply to every rejected message: a NaN price and zero volumes.
        lastPrice = double.NaN;
        lastVolume = 0.0;
        lastQuoteAssetVolume = 0.0;
        openInterest = double.NaN;

        switch (message.Type)
        {
            case MessageType.DayBar:
                // Do not accept DayBar messages. Work on Last messages only
                return false;

            case MessageType.Last:
                if (message is not Last lastMsg)
                {
                    return false;
                }

                lastPrice = lastMsg.Price;
                lastVolume = lastMsg.Size;
                openInterest = lastMsg.OpenInterest;
                lastQuoteAssetVolume = lastMsg.QuoteAssetVolume;

                return true;
        }

        return false;
    }
}
