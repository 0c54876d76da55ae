/*
 * Builds VWAP history items on top of an inner history processor that makes the underlying bars.
 * Initialize checks licences and creates the VwapCalculator with its first range. It then creates
 * the inner processor from the nested aggregation and subscribes to its events. AggregateHistory
 * either replays stored history through the inner processor (time-based) or takes its bars
 * (volume-based), and returns the resulting VWAP items. New inner bars pass through Verify, which
 * may roll to the next interval before Calculate adds them. ProcessQuote passes matching live
 * quotes on, and VWAP events are forwarded only after the first of them.
 */
#define mitano_licences

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using HistoryProcessorVwap.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Aggregations;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.BusinessLayer.Utils.IntervalGeneration;

namespace HistoryProcessorVwap;


public sealed class HistoryProcessorVwap : HistoryProcessor
{
    /// <summary>
    /// Runs once before the type is first used and calls the verification guards on the assemblies
    /// holding Core and HistoryAggregationVwap; an exception here surfaces as a
    /// TypeInitializationException and leaves the type unusable.
    /// </summary>
    static HistoryProcessorVwap()
    {
        Verification.ProcessorSignatureGuard.EnsureSigned(typeof(Core).Assembly.Location);
        Verification.ProcessorSignatureGuard.EnsureSigned(typeof(HistoryAggregationVwap).Assembly.Location);
        Verification.ProcessorAssemblyIdentityGuard.EnsureSameProduct(typeof(Core).Assembly, typeof(HistoryAggregationVwap).Assembly);
    }

    public static HistoryAggregation GetInfo()
    {
        return new HistoryAggregationVwap();
    }

    #region Fields

    private VwapCalculator vwapCalculator;
    private IHistoryProcessor historyProcessor;
    /// <summary>
    /// Raw quote being handed to the inner processor; Calculate(IHistoryItem) reads it and does
    /// nothing while it is null, so it is set only around each inner ProcessQuote call.
    /// </summary>
    private MessageQuote currentQuote;
    private HistoryAggregationVwapParameters parameters;
    private ISessionsContainer sessionsContainer;
    private HistoryType historyType;
    /// <summary>
    /// False during history replay, true from the first live quote accepted by ProcessQuote; until
    /// then no VWAP events are forwarded.
    /// </summary>
    private bool initializationCompleted;

    /// <summary>
    /// Null when the parameters have no Period or creation failed, and then Verify never rolls to a
    /// new range.
    /// </summary>
    private IntervalGenerator intervalGenerator;
    #endregion Fields

    #region Overrides of HistoryProcessor

    /// <summary>
    /// Delegates to the inner processor, so it works only after Initialize has created it.
    /// </summary>
    public override SubscribeQuoteType? GetSubscribeQuoteType => this.historyProcessor.GetSubscribeQuoteType;

    public override void Initialize(HistoryRequestParameters historyRequestParameters)
    {
        // Runs first, so a failed licence check throws before any state is set.
        CheckLicences(historyRequestParameters.Symbol);

        // For any other aggregation the method returns without creating the calculator or the
        // inner processor and without calling base.Initialize.
        if (historyRequestParameters.Aggregation is not HistoryAggregationVwap historyAggregationVwap)
            return;

        this.parameters = historyAggregationVwap.Parameters;

        if (!this.parameters.RollingPeriod.HasValue)
            this.vwapCalculator = new VwapCalculator(
                this.parameters.VwapCalculationType,
                this.parameters.DataType,
                this.parameters.StdCalculationType);
        else
            this.vwapCalculator = new VwapCalculator(
                this.parameters.VwapCalculationType,
                this.parameters.DataType,
                this.parameters.StdCalculationType,
                this.parameters.RollingPeriod.Value);

        var fromTime = historyRequestParameters.FromTime;

        var timeFrame = this.parameters.TimeZone ?? Core.Instance.TimeUtils.SelectedTimeZone;

        this.sessionsContainer = historyRequestParameters.SessionsContainer
            ?? DefaultSessionsContainer.Instance;
        this.historyType = historyAggregationVwap.GetHistoryType;

        var resultFrom = fromTime;
        // A default ToTime means an open-ended request, so the first range runs to
        // DateTime.MaxValue.
        var resultTo = historyRequestParameters.ToTime == default
            ? DateTime.MaxValue
            : historyRequestParameters.ToTime;

        try
        {
            if (this.parameters.Period.HasValue)
            {
                this.intervalGenerator = new ChartIntervalGenerator(
                    fromTime,
                    this.parameters.Period.Value,
                    this.sessionsContainer,
                    timeFrame,
                    historyRequestParameters.NewBarOnSessionBoundaryType);

                // Skips intervals ending at or before FromTime, so the first range is the interval
                // holding FromTime (or the first after it), and its bounds replace the request
                // bounds.
                while (this.intervalGenerator.Current.To <= resultFrom)
                    this.intervalGenerator.MoveNext();

                resultFrom = this.intervalGenerator.Current.From;
                resultTo = this.intervalGenerator.Current.To;
            }
        }
        catch (Exception exception)
        {
            // Generator errors are only logged; the first range keeps the bounds set so far.
            Core.Instance.Loggers.Log(exception);
        }

        this.vwapCalculator.Initialize(new Interval<DateTime>(resultFrom, resultTo));

        // The inner request copies the original but uses the nested aggregation, so the inner
        // processor builds the source bars whose events feed this VWAP.
        var historyRequestPars = new HistoryRequestParameters(historyRequestParameters)
        {
            Aggregation = historyAggregationVwap.Parameters.Aggregation
        };
        this.historyProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(historyRequestPars);
        this.historyProcessor.HistoryItemUpdated += this.OnHistoryItemUpdated;
        this.historyProcessor.NewHistoryItem += this.OnNewHistoryItem;

        base.Initialize(historyRequestParameters);
    }

    public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
    {
        var result = new List<IHistoryItem>();

        switch (this.parameters.DataType)
        {
            case VwapDataType.TimeBased:
                // Time of the latest VWAP item already in the current range before this replay;
                // only newer items are returned below.
                var fromTime = this.vwapCalculator.CurrentRange
                    .Last()?.TimeLeft ?? default;

                foreach (var item in historyHolder.History)
                {
                    switch (item)
                    {
                        // Each stored item is turned back into a live quote of the matching kind
                        // so the inner processor can rebuild bars from it.
                        case HistoryItemLast last:
                            var myLast = new Last(
                                historyHolder.RequestParameters.SymbolId,
                                last.Price,
                                last.Volume,
                                item.TimeLeft)
                            {
                                AggressorFlag = last.AggressorFlag,
                                TickDirection = last.TickDirection
                            };
                            this.currentQuote = myLast;
                            break;

                        case HistoryItemMark mark:
                            var volume = mark.Volume;
                            if (volume.IsNanOrDefault())
                                volume = 1.0;

                            var myMark = new Mark(
                                historyHolder.RequestParameters.SymbolId,
                                item.TimeLeft,
                                mark.Price,
                                volume);
                            this.currentQuote = myMark;
                            break;

                        case HistoryItemTick tick:
                            var bidVolume = tick.BidSize;
                            if (bidVolume.IsNanOrDefault())
                                bidVolume = 1.0;

                            // Only the bid side is used; ask price and size are passed as 0.
                            var myQuote = new Quote(
                                historyHolder.RequestParameters.SymbolId,
                                tick.Bid,
                                bidVolume,
                                0.0,
                                0.0,
                                item.TimeLeft);
                            this.currentQuote = myQuote;
                            break;
                    }

                    // Items of other types leave currentQuote null and are skipped; otherwise the
                    // quote stays readable by Calculate during the inner call and is cleared
                    // afterwards.
                    if (this.currentQuote != null)
                    {
                        this.historyProcessor.ProcessQuote(this.currentQuote);
                        this.currentQuote = null;
                    }
                }

                // Collects from every range, including ranges created when Verify rolled; an item
                // at exactly fromTime is skipped, so if the range ended at 10:05, a replay adding
                // 10:05 and 10:06 returns only 10:06.
                foreach (var range in this.vwapCalculator.VWAPRanges)
                {
                    for (int i = 0; i < range.VWAPs.Values.Count; i++)
                    {
                        var vwap = range.VWAPs.Values[i];

                        if (vwap.TimeLeft <= fromTime)
                            continue;

                        result.Add(vwap);
                    }
                }

                break;

            case VwapDataType.VolumeBased:

                // The inner processor builds the bars, and each one goes through Verify, which
                // adds it to the current range and returns that range's latest VWAP item.
                var fixedHistory = this.historyProcessor.AggregateHistory(historyHolder);

                // Bars earlier than the first returned bar are dropped; an empty result gives 0
                // and nothing to loop over.
                long firstTicksLeft = fixedHistory.FirstOrDefault()?.TicksLeft ?? 0L;

                foreach (var historyItem in fixedHistory)
                {
                    if (!this.Verify(historyItem, out var vwapItem))
                        continue;

                    if (historyItem.TicksLeft < firstTicksLeft)
                        continue;

                    result.Add(vwapItem);
                }

                break;

            default:
                throw new ArgumentException("Unsupported VWAP data type.");
        }

        return result;
    }

    public override void ProcessQuote(MessageQuote messageQuote)
    {
        // Only quotes of the kind the aggregation is built from pass; all others, and every quote
        // for Tick history, are ignored.
        switch (this.historyType)
        {
            case HistoryType.Bid:
            case HistoryType.Ask:
            case HistoryType.Midpoint:
                if (messageQuote is not Quote)
                    return;

                break;
            case HistoryType.Last:
                if (messageQuote is not Last)
                    return;

                break;
            case HistoryType.Mark:
                if (messageQuote is not Mark)
                    return;

                break;

            case HistoryType.Tick:
                return; // Ticks contains both Bid, Ask and Last info. We must wait Bid, Ask or Last tick info

            default:
                return;
        }


        // On the first accepted live quote, every range except the current one is removed, so live
        // updates continue only that range, and event forwarding starts.
        if (!this.initializationCompleted)
        {
            this.ClearPreviousRange();
            this.initializationCompleted = true;
        }

        this.currentQuote = messageQuote;
        this.historyProcessor.ProcessQuote(messageQuote);
        this.currentQuote = null;
    }

    public override void Dispose()
    {
        // Handlers are removed before the inner processor is disposed, so it can no longer call
        // back into this instance.
        if (this.historyProcessor != null)
        {
            this.historyProcessor.HistoryItemUpdated -= this.OnHistoryItemUpdated;
            this.historyProcessor.NewHistoryItem -= this.OnNewHistoryItem;

            this.historyProcessor.Dispose();
        }

        this.vwapCalculator?.Dispose();
    }
    #endregion


    #region Support methods

    /// <summary>
    /// A new inner bar may roll the range in Verify and is added to the VWAP; the result is
    /// forwarded only after the first live quote.
    /// </summary>
    private void OnNewHistoryItem(object sender, HistoryEventArgs args)
    {
        if (!this.Verify(args.HistoryItem, out var resultHistoryItem))
            return;

        if (!this.initializationCompleted)
            return;

        // Once a roll has added a second range, the older ones are dropped so live processing
        // keeps only the current range.
        if (this.vwapCalculator.RangesCount > 1)
            this.ClearPreviousRange();

        // This one-argument OnNewHistoryItem is a different overload from the handler, and it
        // receives the VWAP item instead of the inner bar.
        this.OnNewHistoryItem(new HistoryEventArgs
        {
            HistoryItem = resultHistoryItem
        });
    }

    private void OnHistoryItemUpdated(object sender, HistoryEventArgs args)
    {
        if (!this.Verify(args.HistoryItem.TicksLeft))
            return;

        switch (this.parameters.DataType)
        {
            case VwapDataType.TimeBased:
                this.Calculate(args.HistoryItem);
                break;

            case VwapDataType.VolumeBased:
                // Updates pass updateExisting false, while new bars go through Verify with true;
                // what the flag changes is decided by the range's Calculate.
                this.Calculate(args.HistoryItem, updateExisting: false);
                break;
        }

        if (!this.initializationCompleted)
            return;

        var currVwap = this.vwapCalculator.CurrentRange?.Last();

        if (currVwap == null)
            return;

        this.OnHistoryItemUpdated(new HistoryEventArgs
        {
            HistoryItem = currVwap
        });
    }

    private bool Verify(IHistoryItem historyItem, out VwapHistoryItem resultHistoryItem)
    {
        resultHistoryItem = null;

        if (!this.Verify(historyItem.TicksLeft))
            return false;

        // A bar at or past the current range's right edge starts a new range: the generator
        // advances to the interval holding the bar and Initialize appends a range for it. With
        // ranges 09:00–10:00 and a bar at 10:00, To equals the bar time, so the generator moves on
        // to an interval ending after 10:00.
        if (this.vwapCalculator.CurrentRange != null
            && this.vwapCalculator.CurrentRange.RightRange <= historyItem.TimeLeft)
        {
            if (this.intervalGenerator is not null)
            {
                while (this.intervalGenerator.Current.To <= historyItem.TimeLeft)
                    this.intervalGenerator.MoveNext();

                this.vwapCalculator.Initialize(this.intervalGenerator.Current);
            }
        }

        switch (this.parameters.DataType)
        {
            case VwapDataType.TimeBased:
                this.Calculate(historyItem);
                break;

            case VwapDataType.VolumeBased:
                this.Calculate(historyItem, true);
                break;
        }

        resultHistoryItem = this.vwapCalculator.CurrentRange?.Last();

        return resultHistoryItem != null;
    }

    /// <summary>
    /// Builds the sample from the raw quote but stamps it with the bar's left time; a null or
    /// unsupported quote adds nothing.
    /// </summary>
    private void Calculate(IHistoryItem historyItem)
    {
        if (this.currentQuote == null)
            return;

        VWAPSourceItem code;

        switch (this.currentQuote)
        {
            case Last last:
                code = new VWAPSourceItem
                {
                    Price = last.Price,
                    Time = historyItem.TimeLeft,
                    Size = last.Size,
                    Close = last.Price,
                };
                break;

            case Quote quote:
                code = new VWAPSourceItem
                {
                    Price = quote.Bid,
                    Time = historyItem.TimeLeft,
                    Size = quote.BidSize,
                    Close = quote.Bid,
                };
                break;

            case Mark mark:
                code = new VWAPSourceItem
                {
                    Price = mark.Price,
                    Time = historyItem.TimeLeft,
                    Size = mark.Size,
                    Close = mark.Price,
                };
                break;

            default:
                code = null;
                break;
        }

        if (code == null)
            return;

        if (code.Size.IsNanOrDefault())
            code.Size = 1.0;

        this.vwapCalculator.Calculate(code, true);
    }

    /// <summary>
    /// Bar-based sample: the price follows the configured price type, the size comes from
    /// GetVolumeValue, and Close is always the bar close.
    /// </summary>
    private void Calculate(IHistoryItem historyItem, bool updateExisting)
    {
        this.vwapCalculator.Calculate(new VWAPSourceItem
        {
            Price = GetPriceValue(historyItem, this.parameters.PriceType),
            Size = GetVolumeValue(historyItem),
            Time = historyItem.TimeLeft,
            Close = GetPriceValue(historyItem, VwapPriceType.Close),
        }, updateExisting);
    }

    private bool Verify(long historyItemTicksLeft)
    {
        if (this.sessionsContainer != null)
        {
            bool containsBar = this.sessionsContainer.ContainsDate(historyItemTicksLeft);

            if (!containsBar)
                return false;
        }

        long ticksLeft = historyItemTicksLeft;
        // Items before the current range start are rejected; if the calculator is null, the lifted
        // comparison with null is false and the item passes.
        if (ticksLeft < this.vwapCalculator?.CurrentRange.LeftRange.Ticks)
            return false;

        return true;
    }

    private void ClearPreviousRange()
    {
        // VWAPRanges returns an array copy, so ranges can be removed while looping; Remove also
        // disposes each one.
        foreach (var vwap in this.vwapCalculator.VWAPRanges)
        {
            if (ReferenceEquals(this.vwapCalculator.CurrentRange, vwap))
                continue;

            this.vwapCalculator.Remove(vwap);
        }
    }

    private static double GetPriceValue(IHistoryItem historyItem, VwapPriceType priceType)
    {
        // Example with High 12, Low 8, Close 10: Median is (12+8)/2 = 10 and Typical is
        // (12+8+10)/3 = 10; an unknown type gives NaN.
        return priceType switch
        {
            VwapPriceType.Open => historyItem[PriceType.Open],
            VwapPriceType.High => historyItem[PriceType.High],
            VwapPriceType.Low => historyItem[PriceType.Low],
            VwapPriceType.Close => historyItem[PriceType.Close],
            VwapPriceType.Median => (historyItem[PriceType.High] + historyItem[PriceType.Low]) / 2.0,
            VwapPriceType.Typical => (historyItem[PriceType.High] + historyItem[PriceType.Low] + historyItem[PriceType.Close]) / 3.0,
            VwapPriceType.Weighted => (historyItem[PriceType.Open] + historyItem[PriceType.High] + historyItem[PriceType.Low] + historyItem[PriceType.Close]) / 4.0,
            _ => double.NaN,
        };
    }

    private static double GetVolumeValue(IHistoryItem historyItem)
    {
        // Volume is used first; if it is missing or zero, Weight is used but raised to at least 1
        // (0.4 becomes 1.0, 5 stays 5); if both are missing, the result is 1.
        double value = historyItem[PriceType.Volume];

        if (!value.IsNanOrDefault())
            return value;

        value = historyItem[PriceType.Weight];

        if (value.IsNanOrDefault())
            return 1.0;

        return Math.Max(value, 1.0);
    }

    #region Licencing
    /// <summary>
    /// The method and its calls are compiled in only when one of these symbols is defined; this
    /// file defines mitano_licences.
    /// </summary>
    [Conditional("mitano_licences")]
    [Conditional("mitano_in_licences")]
    [Conditional("partner_a_licences")]
    [Conditional("ralnelor_licences")]
    [Conditional("mitano_br_licences")]
    [Conditional("talritro_licences")]
    [Conditional("garmerix_licences")]
    [Conditional("mirero_licences")]
    [Conditional("mitano_ft_licences")]
    [Conditional("partner_b_licences")]
    [Conditional("partner_c_licenses")]
    [Conditional("partner_d_licences")]
    [Conditional("mitano_de_licences")]
    [Conditional("talvezo_licences")]
    [Conditional("partner_e_licences")]
    [Conditional("partner_f_licences")]
    private static void CheckLicences(Symbol symbol)
    {
        // Passes as soon as any listed name has a licence rule or is allowed for the symbol; only
        // when none passes is the error reported and Initialize aborted by the exception.
        foreach (var licenceName in new[] { "vwap", "vwap_as1", "vwap_ni", "vwap_vol", "vwap_na" })
        {
            if (Core.Instance.Licences.GetLicenceRuleItem(licenceName) != null)
                return;

            if (Core.Instance.RulesManager.IsAllowedBySymbol(symbol, licenceName))
                return;
        }

        Core.Instance.Licences.OnLicenceCheckError(361128070, string.Empty);
        throw new ArgumentException("VWAP is not available in your edition. Buy the advanced edition of the trading platform or get VWAP.");
    }

    #endregion Licencing
    #endregion Support methods
}
