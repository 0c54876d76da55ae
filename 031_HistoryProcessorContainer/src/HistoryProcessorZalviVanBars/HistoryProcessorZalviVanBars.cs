using System;
using System.Collections.Generic;
using System.Threading;
using Licensing;
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorZalviVanBars;

/// <summary>
/// Represents an implementation of history processor ZalviVanBars.
/// </summary>
public class HistoryProcessorZalviVanBars : HistoryProcessor
{
    #region Static constructors

    /// <summary>
    /// Static constructor.
    /// </summary>
    static HistoryProcessorZalviVanBars()
    {
        SignatureChecker.Check(typeof(Core).Assembly.Location);
        SignatureChecker.Check(typeof(HistoryProcessorZalviVanBars).Assembly.Location);
        AssemblyChecker.Check(typeof(Core).Assembly, typeof(HistoryProcessorZalviVanBars).Assembly);
    }

    #endregion Static constructors

    #region fields

    /// <summary>
    /// Stores internal processor parameter - length.
    /// </summary>
    private int length;

    /// <summary>
    /// Stores internal processor parameter - priceStep.
    /// </summary>
    private double priceStep;

    /// <summary>
    /// Stores calculating value - heightLong.
    /// </summary>
    private double heightLong;

    /// <summary>
    /// Stores calculating value - heightShort.
    /// </summary>
    private double heightShort;

    /// <summary>
    /// Stores calculating value - heightLongShort.
    /// </summary>
    private double heightLongShort;

    /// <summary>
    /// Stores calculating value - maxCounter.
    /// </summary>
    private int maxCounter;

    /// <summary>
    /// Stores calculating value - priceHigh.
    /// </summary>
    private double priceHigh;

    /// <summary>
    /// Stores calculating value - priceLow.
    /// </summary>
    private double priceLow;

    /// <summary>
    /// Stores calculation current bar.
    /// </summary>
    private HistoryItemBar currentBar;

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
        return new HistoryAggregationZalviVanBars(20);
    }

    /// <summary>
    /// This property is related to subscribing for quotes.
    /// </summary>
    public override SubscribeQuoteType? GetSubscribeQuoteType => SubscribeQuoteType.Last;

    /// <summary>
    /// Lets the platform restart the processor when a new trading day opens.
    /// </summary>
    public HistoryProcessorZalviVanBars()
    {
        IsResetOnDayOpeningAllowed = true;
    }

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
        // Both licence rules must be present. If either is missing, a licence error is reported
        // and Initialize throws before any state is set.
        if (Core.Instance.Licences.GetLicenceRuleItem("HistoryProcessorZalviVanBars_(v.1.0)") == null
            || Core.Instance.Licences.GetLicenceRuleItem("HistoryProcessorZalviVanBarsBid_(v.1.0)") == null)
        {
            Core.Instance.Licences.OnLicenceCheckError("Aggregation " + historyRequestParameters.Aggregation.Name + " wasn't bought", string.Empty);

            throw new ArgumentException("Aggregation was not bought");
        }

        base.Initialize(historyRequestParameters);

        if (historyRequestParameters.Aggregation is not HistoryAggregationZalviVanBars histSpyParam)
        {
            throw new InvalidOperationException("Incorrect HistoryAggregationZalviVanBars parameters" + historyRequestParameters.Aggregation.Name);
        }

        length = histSpyParam.BarsPeriodValue;
        // The symbol's tick size is the unit for all bar heights.
        priceStep = historyRequestParameters.Symbol.TickSize;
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

        if (historyHolder.RequestParameters.Aggregation is not HistoryAggregationTick histAgrTick) // fast check of aggregation type and period
        {
            throw new InvalidOperationException("Aggregation must be HistoryAggregationTick");
        }

        if (histAgrTick.HistoryType != HistoryType.Last)
        {
            throw new InvalidOperationException("Aggregation HistoryType must be Last");
        }

        #endregion parameters checking

        List<IHistoryItem> newAggHistory = [];
        IList<IHistoryItem> tickHistory = historyHolder.History;
        CancellationToken cancellationToken = historyHolder.RequestParameters.CancellationToken;

        for (int i = 0; i < tickHistory.Count; i++)
        {
            if (cancellationToken.IsCancellationRequested)
            {
                return newAggHistory;
            }

            IHistoryItem historyItem = tickHistory[i];

            long ticksLeft = historyItem.TicksLeft;

            double lastPrice = historyItem[PriceType.Last];
            double lastVolume = historyItem[PriceType.Volume];
            double lastQuoteAssetVolume = historyItem[PriceType.QuoteAssetVolume];
            double lastOpenInterest = historyItem[PriceType.OpenInterest];
            double fundingRate = historyItem[PriceType.FundingRate];

            // Only bars reported as new are collected. Changes to a bar already in the list happen
            // on the same object, so they need no extra entry.
            UpdateCurrentBar(ticksLeft, lastPrice, lastVolume, lastQuoteAssetVolume, lastOpenInterest, fundingRate, out IHistoryItem fullBarUpdated, out _);

            if (fullBarUpdated != null)
            {
                newAggHistory.Add(fullBarUpdated);
            }
        }

        return newAggHistory;
    }

    public override void ProcessQuote(MessageQuote messageQuote)
    {
        // daybar open interest state update
        if (currentBar != null && messageQuote is DayBar dayBar)
        {
            if (!double.IsNaN(dayBar.OpenInterest))
            {
                currentBar.OpenInterest = dayBar.OpenInterest;
            }

            if (!double.IsNaN(dayBar.FundingRate))
            {
                currentBar.FundingRate = dayBar.FundingRate;
            }

            return;
        }

        if (messageQuote is not Last lastMsg)
        {
            return;
        }

        UpdateCurrentBar(lastMsg.Time.Ticks, lastMsg.Price, lastMsg.Size, lastMsg.QuoteAssetVolume, lastMsg.OpenInterest, double.NaN, out IHistoryItem fullBarUpdated, out IHistoryItem lastBarUpdated);

        // The closed bar's final update is sent before the new bar, so listeners finish the old
        // bar first.
        if (lastBarUpdated != null)
        {
            OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = lastBarUpdated });
        }

        if (fullBarUpdated != null)
        {
            OnNewHistoryItem(new HistoryEventArgs { HistoryItem = fullBarUpdated });
        }
    }

    /// <summary>
    /// Extends currentBar with one tick. When the price leaves the [priceLow, priceHigh] band, the
    /// old bar closes at the band edge and a new bar opens. fullBarUpdated is set to a newly opened
    /// bar; lastBarUpdated is set to the bar that was only extended or just closed.
    /// </summary>
    private void UpdateCurrentBar(long ticksLeft, double lastPrice, double lastVolume, double quotedVolume, double openInterest, double fundingRate, out IHistoryItem fullBarUpdated, out IHistoryItem lastBarUpdated)
    {
        fullBarUpdated = null;
        lastBarUpdated = null;

        // A bar is rebuilt from scratch on the first tick and whenever the platform asks for a
        // reset.
        if (currentBar == null || IsResetRequired(currentBar.TicksLeft, ticksLeft))
        {
            // Example with length 20 and tick size 0.25: heightLong = 20 × 0.25 = 5; heightShort =
            // round(20 × 0.01 × 20) = 4 ticks = 1.0; heightLongShort = 5 − 1 = 4.
            heightLong = (int)Math.Round(1.0 * length) * priceStep;
            heightShort = (int)Math.Round(length * 0.01 * length) * priceStep;
            heightLongShort = (length * priceStep) - heightShort;
            // While maxCounter is 0, both band edges equal the opening price, so the next tick
            // that moves the price starts a new bar.
            priceHigh = lastPrice + (heightLongShort * maxCounter);
            priceLow = lastPrice - (heightLongShort * maxCounter);

            // first bar
            AggregateCurrentBarWithTick(ticksLeft, lastPrice, lastPrice, lastPrice, lastPrice, lastVolume, quotedVolume, openInterest, fundingRate);
            fullBarUpdated = currentBar;
            return;
        }

        bool tickFromNewBar = lastPrice > priceHigh;
        bool tickFromNewDrop = lastPrice < priceLow;

        var high = currentBar.High;
        var low = currentBar.Low;

        if (tickFromNewBar || tickFromNewDrop)
        {
            //Setting a new bar without regard to heights
            double price = tickFromNewBar ? Math.Min(lastPrice, priceHigh) : tickFromNewDrop ? Math.Max(lastPrice, priceLow) : lastPrice;

            maxCounter = tickFromNewBar ? 1 : tickFromNewDrop ? -1 : 0;
            // The new bar opens heightShort back from the edge in the direction of the move.
            // Example: after an up break at 105 with heightShort 1.0, the new bar opens at 104.
            var newOpen = price - (heightShort * maxCounter);

            // Closes the current bar at the capped price; passing null keeps its right edge where
            // it was.
            AggregateCurrentBarWithTick(null, tickFromNewBar ? price : high, tickFromNewDrop ? price : low, price, lastVolume, quotedVolume, openInterest, fundingRate);
            lastBarUpdated = currentBar;

            //Setting the opening of a new bar based on heights
            priceHigh = price + (maxCounter > 0 ? heightLongShort : heightLong);
            priceLow = price - (maxCounter > 0 ? heightLong : heightLongShort);
            // The breaking tick's volume is added to the closed bar and also starts the new bar,
            // so it is counted in both.
            AggregateCurrentBarWithTick(ticksLeft, newOpen, tickFromNewBar ? price : newOpen, tickFromNewDrop ? price : newOpen, price, lastVolume, quotedVolume, openInterest, fundingRate);
            fullBarUpdated = currentBar;
        }
        else
        {
            //Flow heights within the limits of the margin
            AggregateCurrentBarWithTick(ticksLeft, Math.Max(high, lastPrice), Math.Min(low, lastPrice), lastPrice, lastVolume, quotedVolume, openInterest, fundingRate);
            lastBarUpdated = currentBar;
        }
    }

    /// <summary>
    /// Replaces currentBar with a new bar that starts at least one tick after the previous bar's
    /// right edge, so bars never overlap in time even when ticks share a timestamp.
    /// </summary>
    private void AggregateCurrentBarWithTick(long ticksLeft, double open, double high, double low, double close, double itemVolume, double itemQuoteAssetVolume, double openInterest, double fundingRate)
    {
        long ticksLeftValue = 0;
        if (currentBar != null)
        {
            ticksLeftValue = currentBar.TicksRight;
        }

        long ticksRight = Math.Max(ticksLeftValue + 1, ticksLeft);
        currentBar = new HistoryItemBar
        {
            TicksLeft = ticksRight,
            TicksRight = ticksRight + 1,
            Open = open,
            High = high,
            Low = low,
            Close = close,
            Volume = itemVolume,
            QuoteAssetVolume = itemQuoteAssetVolume,
            Ticks = 1
        };

        if (!double.IsNaN(openInterest))
        {
            currentBar.OpenInterest = openInterest;
        }

        if (!double.IsNaN(fundingRate))
        {
            currentBar.FundingRate = fundingRate;
        }
    }

    /// <summary>
    /// Updates the open bar in place. High and Low are set exactly as given, so the caller must
    /// pass values that already include the bar's existing range.
    /// </summary>
    private void AggregateCurrentBarWithTick(long? ticksLeft, double high, double low, double close, double itemVolume, double itemQuoteAssetVolume, double openInterest, double fundingRate)
    {
        if (ticksLeft != null)
        {
            // The right edge stays at least one tick after the left edge.
            currentBar.TicksRight = Math.Max(ticksLeft.Value, currentBar.TicksLeft + 1);
        }

        currentBar.High = high;
        currentBar.Low = low;
        currentBar.Close = close;
        currentBar.Volume += itemVolume;
        currentBar.QuoteAssetVolume += itemQuoteAssetVolume;
        currentBar.Ticks++;

        if (!double.IsNaN(openInterest))
        {
            currentBar.OpenInterest = openInterest;
        }

        if (!double.IsNaN(fundingRate))
        {
            currentBar.FundingRate = fundingRate;
        }
    }
}
