namespace HistoryProcessorTimeStatistics;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Misc;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;

/// <summary>
/// Provides historical data processing with time-based statistics aggregation capabilities.
/// </summary>
/// <remarks>
/// This processor aggregates tick-level market data into time-based intervals with statistical analysis,
/// including volume and trade counts separated by aggressor flag (buy/sell). Supports live quote updates,
/// time statistics conversion, and seamless integration with live bar aggregation.
/// </remarks>
public sealed class HistoryProcessorTimeStatistics : HistoryProcessor
{
    private Period currentPreviousBarAggregationPeriod;
    private HistoryItemBarCreator barCreator;
    private HistoryItemTimeStatistics currentStatistics;
    private long lastUpdateTicks;

    /// <summary>
    /// Returns aggregation configuration for time statistics processing.
    /// </summary>
    /// <returns>
    /// <see cref="HistoryAggregationTimeStatistics"/> configured with <see cref="Period.MIN1"/> base period.
    /// </returns>
    public static new HistoryAggregation GetInfo()
    {
        return new HistoryAggregationTimeStatistics(Period.MIN1);
    }

    /// <summary>
    /// Static constructor that performs critical assembly validation on type initialization.
    /// </summary>
    static HistoryProcessorTimeStatistics()
    {
        // The platform's core assembly is checked before this plugin's assembly, and both are
        // checked before their product and version are compared. Any failure ends the whole
        // process, so a type load of this class may never return.
        FileChecker.CheckFilePath(typeof(TradingPlatform.BusinessLayer.Core).Assembly.Location);
        FileChecker.CheckFilePath(typeof(HistoryProcessorTimeStatistics).Assembly.Location);
        Checker.Check(typeof(TradingPlatform.BusinessLayer.Core).Assembly, typeof(HistoryProcessorTimeStatistics).Assembly);
    }

    public HistoryProcessorTimeStatistics()
    {
        // This default applies until Initialize replaces it, so the period checks in
        // AggregateHistory compare against one minute if Initialize has not run.
        currentPreviousBarAggregationPeriod = Period.MIN1;
    }

    /// <summary>
    /// Initializes the processor with <see cref="HistoryAggregationTimeStatistics"/>
    /// </summary>
    /// <param name="historyRequestParameters">History request parameters containing aggregation and subscription settings.</param>
    public override void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        // The base class is initialized first so that SessionTransitionMonitor is ready before it
        // is passed to the bar creator below.
        base.Initialize(historyRequestParameters);

        if (historyRequestParameters.Aggregation is not HistoryAggregationTimeStatistics historyAggregationTimeStatistics)
        {
            throw new InvalidOperationException(Strings.InvalidAggregationFormat + historyRequestParameters.Aggregation.Name);
        }

        // A default base period has no bar length, so FindBarBorders could not produce borders.
        // The request is rejected here rather than on the first tick.
        if (historyAggregationTimeStatistics.Period.BasePeriod == default)
        {
            throw new ArgumentException(Strings.PleaseSet + historyAggregationTimeStatistics.Name + Strings.BasePeriodProperty);
        }

        currentPreviousBarAggregationPeriod = historyAggregationTimeStatistics.Period;
        // Every bar border in this processor comes from this creator. It must be rebuilt whenever
        // the period changes, or bars keep the old length.
        barCreator = HistoryItemBarCreator.CreateHistoryAggregator(currentPreviousBarAggregationPeriod, SessionTransitionMonitor);
    }

    /// <summary>
    /// Aggregates historical data into time statistics bars with cancellation support.
    /// </summary>
    /// <param name="historyHolder">History holder containing data and request parameters.</param>
    /// <returns>
    /// <see cref="IList{T}"/> of <see cref="IHistoryItem"/> representing aggregated time statistics bars.
    /// </returns>
    /// <exception cref="ArgumentNullException">Thrown when historyHolder or History is null.</exception>
    /// <remarks>
    /// Incoming aggregation type determines processing method:
    /// <para>
    /// <see cref="HistoryAggregationTick"/> - processes tick data into statistics bars.
    /// </para>
    /// <para>
    /// <see cref="HistoryAggregationTimeStatistics"/> - converts existing statistics bars.
    /// Throws <see cref="ArgumentNullException"/> if incoming period exceeds processor's period.
    /// </para>
    /// <para>
    /// <see cref="HistoryAggregationVolumeProfile"/> - converts volume profile bars to statistics.
    /// Throws <see cref="ArgumentNullException"/> if incoming period exceeds processor's period.
    /// </para>
    /// <para>
    /// Monitors <see cref="CancellationToken"/> during processing
    /// when history provider returns large historical datasets.
    /// </para>
    /// </remarks>
    public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
    {
        if (historyHolder == null)
        {
            throw new ArgumentNullException(Strings.HistoryHolder);
        }

        if (historyHolder.History == null)
        {
            throw new ArgumentNullException(Strings.History);
        }
        
        // The incoming aggregation picks the converter, and each converter casts every history
        // item to its own item type. A list holding other item types fails with an invalid cast
        // inside the loop.
        switch (historyHolder.RequestParameters.Aggregation)
        {
            case HistoryAggregationTick:
                return AggregateHistoryTickToTimeStatistics(historyHolder.History, historyHolder.RequestParameters.CancellationToken);
            
            case HistoryAggregationTimeStatistics historyAggregationTimeStatistics:
                {
                    // Only same-size or smaller source bars can be merged. For example, five
                    // one-minute bars fill one five-minute bar, but one ten-minute bar cannot be
                    // split into five-minute bars.
                    if (historyAggregationTimeStatistics.Period > currentPreviousBarAggregationPeriod)
                    {
                        throw new ArgumentNullException(Strings.ReceivingPeriod + currentPreviousBarAggregationPeriod + Strings.ImpossibleConvertingLargerPeriod + historyAggregationTimeStatistics.Period);
                    }
                    return AggregateHistoryBarToTimeStatistics(historyHolder.History, historyHolder.RequestParameters.CancellationToken);
                }
            
            case HistoryAggregationVolumeProfile volumeProfile:
                {
                    if (volumeProfile.Period > currentPreviousBarAggregationPeriod)
                    {
                        throw new ArgumentNullException(Strings.ReceivingPeriod + currentPreviousBarAggregationPeriod + Strings.ImpossibleConvertingLargerPeriod + volumeProfile.Period);
                    }
                    return AggregateVolumeProfileToTimeStatistics(historyHolder.History, historyHolder.RequestParameters.CancellationToken);
                }
            
            default:
                throw new ArgumentNullException(Strings.ProcessedAggregationFormat + historyHolder.RequestParameters.Aggregation.Name);
        }
    }

    /// <summary>
    /// Processes live quotes to update time statistics bars and trigger events.
    /// </summary>
    /// <param name="messageQuote">Quote message to process.</param>
    /// <remarks>
    /// Only processes <see cref="Last"/> instances. When quote timestamp exceeds current bar,
    /// triggers <c>OnNewHistoryItem</c>. Otherwise triggers <c>OnHistoryItemUpdated</c>.
    /// </remarks>
    public override void ProcessQuote(MessageQuote messageQuote)
    {
        if (messageQuote is not Last last)
        {
            return;
        }

        // Zero means no tick has been seen yet, so the first quote is always accepted.
        if (lastUpdateTicks != 0)
        {
            // Quotes older than the last one applied are dropped, so a late tick cannot reopen or
            // grow a bar that has already closed. Quotes with an equal timestamp still pass.
            if (lastUpdateTicks > messageQuote.Time.Ticks)
            {
                return;
            }
        }

        // The timestamp is stored before aggregation, and history loading writes the same field. A
        // live quote older than the last history tick is therefore ignored.
        lastUpdateTicks = messageQuote.Time.Ticks;

        // A true result means the tick started a new bar, so listeners get a new item instead of
        // an update of the previous one.
        if (AggregateHistoryTickToTimeStatistics(last.Time.Ticks, last.Size, last.AggressorFlag))
        {
            OnNewHistoryItem(new HistoryEventArgs { HistoryItem = currentStatistics });
        }
        else
        {
            OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = currentStatistics });
        }
    }

    /// <returns> A <see cref="string"/> representing remaining time until the next bar closes. </returns>
    public override string GetTimeToNextBar()
    {
        if (currentStatistics == null)
        {
            return null;
        }

        // The result is negative once the clock passes the right border before the next tick
        // arrives, because the bar only rolls over on a later tick.
        return TimeSpan.FromTicks(currentStatistics.TicksRight - Core.Instance.TimeUtils.DateTimeUtcNow.Ticks).ToReadable();
    }

    /// <summary>
    /// Aggregates historical tick data into statistics bars.
    /// </summary>
    /// <remarks>
    /// Monitors cancellation token for long-running processing. Adds a bar when it is created.
    /// </remarks>
    private IList<IHistoryItem> AggregateHistoryTickToTimeStatistics(IList<IHistoryItem> history, CancellationToken cancellationToken)
    {
        var result = new List<IHistoryItem>();
        
        // The bar currently being filled is added only when it is created and is not flushed at
        // the end. It stays in currentStatistics, where later live quotes keep updating the same
        // instance already in the list.
        foreach (HistoryItemLast t in history)
        {
            if (cancellationToken.IsCancellationRequested)
            {
                return result;
            }

            if (AggregateHistoryTickToTimeStatistics(t.TicksLeft, t.Volume, t.AggressorFlag))
            {
                result.Add(currentStatistics);
            }

            // Recording the last history tick lets ProcessQuote skip live quotes that the history
            // already covered.
            lastUpdateTicks = t.TicksLeft;
        }
        return result;
    }

    /// <summary>
    /// Converts existing statistics bars to specified aggregation period.
    /// </summary>
    /// <remarks>
    /// Monitors cancellation token for long-running processing.
    /// </remarks>
    private IList<IHistoryItem> AggregateHistoryBarToTimeStatistics(IList<IHistoryItem> history, CancellationToken cancellationToken)
    {
        var result = new List<IHistoryItem>();
        
        foreach (HistoryItemTimeStatistics t in history)
        {
            if (cancellationToken.IsCancellationRequested)
            {
                return result;
            }

            // A source bar starting after the right border closes the current bar. A bar starting
            // exactly on the border is still merged into it.
            if (currentStatistics != null && t.TicksLeft > currentStatistics.TicksRight)
            {
                result.Add(currentStatistics);
                currentStatistics = null;
            }
            
            if (currentStatistics == null)
            {
                barCreator.FindBarBorders(new DateTime(t.TicksLeft, DateTimeKind.Utc), out var leftBorder, out var rightBorder);
                // The first source bar is copied whole, and only its borders are widened to the
                // target period. For example, a 10:03 one-minute bar opens a 10:00–10:05 bar when
                // the period is five minutes.
                currentStatistics = new HistoryItemTimeStatistics(t)
                {
                    TicksLeft = leftBorder,
                    TicksRight = rightBorder
                };
            }
            else
            {
                currentStatistics.Volume += t.Volume;
                currentStatistics.Trades += t.Trades;
                currentStatistics.BuyVolume += t.BuyVolume;
                currentStatistics.BuyTrades += t.BuyTrades;
                currentStatistics.SellVolume += t.SellVolume;
                currentStatistics.SellTrades += t.SellTrades;
            }
        }

        // The last partial bar is flushed here but also remains current, so live ticks continue
        // filling it.
        if (currentStatistics != null)
        {
            result.Add(currentStatistics);
        }
        
        return result;
    }

    /// <summary>
    /// Converts volume profile bars to statistics bars.
    /// </summary>
    /// <remarks>
    /// Monitors cancellation token for long-running processing.
    /// </remarks>
    private IList<IHistoryItem> AggregateVolumeProfileToTimeStatistics(IList<IHistoryItem> history, CancellationToken cancellationToken)
    {
        var result = new List<IHistoryItem>();
        
        foreach (HistoryItemVolumeProfile t in history)
        {
            if (cancellationToken.IsCancellationRequested)
            {
                return result;
            }

            if (currentStatistics != null && t.TicksLeft > currentStatistics.TicksRight)
            {
                result.Add(currentStatistics);
                currentStatistics = null;
            }
            
            if (currentStatistics == null)
            {
                barCreator.FindBarBorders(new DateTime(t.TicksLeft, DateTimeKind.Utc), out var leftBorder, out var rightBorder);
                // Each profile bar is collapsed across all its price levels into single totals.
                // Direction-less trades count toward Volume and Trades only.
                currentStatistics = new HistoryItemTimeStatistics()
                {
                    TicksLeft = leftBorder,
                    TicksRight = rightBorder,
                    Volume = t.PriceLevels.Values.Sum(x => x.Volume),
                    Trades = t.PriceLevels.Values.Sum(x => x.Trades),
                    BuyVolume = t.PriceLevels.Values.Sum(x => x.BuyVolume),
                    BuyTrades = t.PriceLevels.Values.Sum(x => x.BuyTrades),
                    SellVolume = t.PriceLevels.Values.Sum(x => x.SellVolume),
                    SellTrades = t.PriceLevels.Values.Sum(x => x.SellTrades),
                };
            }
            else
            {
                currentStatistics.Volume += t.PriceLevels.Values.Sum(x => x.Volume);
                currentStatistics.Trades += t.PriceLevels.Values.Sum(x => x.Trades);
                currentStatistics.BuyVolume += t.PriceLevels.Values.Sum(x => x.BuyVolume);
                currentStatistics.BuyTrades += t.PriceLevels.Values.Sum(x => x.BuyTrades);
                currentStatistics.SellVolume += t.PriceLevels.Values.Sum(x => x.SellVolume);
                currentStatistics.SellTrades += t.PriceLevels.Values.Sum(x => x.SellTrades);
            }
        }

        if (currentStatistics != null)
        {
            result.Add(currentStatistics);
        }
        
        return result;
    }

    /// <summary>
    /// Adds a trade tick to current statistics bar or creates a new one
    /// </summary>
    /// <param name="time">Time ticks of the tick</param>
    /// <param name="volume">Volume of the tick</param>
    /// <param name="aggressorFlag">Aggressor flag of the tick</param>
    /// <returns>Returns true if a new bar was created, false otherwise</returns>
    private bool AggregateHistoryTickToTimeStatistics(long time, double volume, AggressorFlag aggressorFlag)
    {
        if (currentStatistics == null)
        {
            CreateNewStatisticsBar(time, volume, aggressorFlag);
            return true;
        }

        // The comparison is strict, so a tick stamped exactly at TicksRight stays in the current
        // bar. Skipped intervals with no ticks produce no empty bars.
        if (time > currentStatistics.TicksRight)
        {
            CreateNewStatisticsBar(time, volume, aggressorFlag);
            return true;
        }
        
        currentStatistics.Volume += volume;
        currentStatistics.Trades++;
        
        // Ticks whose flag is neither Buy nor Sell add to the totals only. As a result, BuyVolume
        // plus SellVolume can be less than Volume.
        switch (aggressorFlag)
        {
            case AggressorFlag.Buy:
                currentStatistics.BuyVolume += volume;
                currentStatistics.BuyTrades++;
                break;
            
            case AggressorFlag.Sell:
                currentStatistics.SellVolume += volume;
                currentStatistics.SellTrades++;
                break;
        }

        return false;
    }
    
    /// <summary>
    /// Creates a new statistics bar when trade time exceeds current bar boundary
    /// </summary>
    /// <param name="time">Time ticks of the tick</param>
    /// <param name="volume">Volume of the tick</param>
    /// <param name="aggressorFlag">Aggressor flag of the tick</param>
    private void CreateNewStatisticsBar(long time, double volume, AggressorFlag aggressorFlag)
    {
        // Borders come from the bar creator, not from the tick time, so every bar is aligned to
        // the period grid and to session transitions.
        barCreator.FindBarBorders(new DateTime(time, DateTimeKind.Utc), out var leftBorder, out var rightBorder);
        var newStatistics = new HistoryItemTimeStatistics
        {
            TicksLeft = leftBorder,
            TicksRight = rightBorder,
            Volume = volume,
            Trades = 1,
        };

        // The same Buy/Sell split as in the update path is applied here, so a bar's first tick is
        // counted exactly like later ones.
        switch (aggressorFlag)
        {
            case AggressorFlag.Buy:
                newStatistics.BuyVolume = volume;
                newStatistics.BuyTrades = 1;
                break;

            case AggressorFlag.Sell:
                newStatistics.SellVolume = volume;
                newStatistics.SellTrades = 1;
                break;
        }

        currentStatistics = newStatistics;
    }
}
