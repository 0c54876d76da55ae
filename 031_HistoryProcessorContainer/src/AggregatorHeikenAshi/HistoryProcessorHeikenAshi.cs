/*
 * Builds Heiken Ashi candles on top of an inner history processor that produces ordinary time,
 * tick or volume bars. Initialize checks licence rules, copies the Heiken Ashi settings, swaps the
 * request's aggregation for the inner one, creates that processor and subscribes to its new and
 * updated item events. The bulk AggregateHistory path and the live event handlers both feed each
 * source bar through the two private overloads. Those overloads keep the candle being built in
 * _item and the previous candle in _prevItem, so bars must arrive in time order. With smoothing
 * on, each candle passes through two chained smoothers and is emitted only once both return a bar;
 * a one-tick source passes through unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using AggregatorHeikenAshi.Utils.Settings;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace AggregatorHeikenAshi
{
    public sealed class HistoryProcessorHeikenAshi : HistoryProcessor
    {
        private HeikenAshiSource Source;
        private int Value;
        private bool SetCloseToCurrentPriceForLastBar;
        private bool Smoothing;
        private int SmoothingPeriod;
        private HeikenAshiSmoosedType smoothingType1;
        private Smoothing.BarSmoother Smoother1;
        private HeikenAshiSmoosedType smoothingType2;
        private Smoothing.BarSmoother Smoother2;
        private IHistoryProcessor HistoryProcessor;
        /// <summary>
        /// Candle currently being built; after the first source bar it is a fresh object per bar,
        /// but on the first AggregateHistory call it starts as the first input bar itself.
        /// </summary>
        HistoryItemBar _item;
        /// <summary>
        /// Last finished candle; its open and close give the next candle's open.
        /// </summary>
        HistoryItemBar _prevItem;
        /// <summary>
        /// Last bar returned by the inner processor in AggregateHistory, re-applied as an update
        /// when a later call returns no bars.
        /// </summary>
        IHistoryItem _lastItem;
        /// <summary>
        /// True while a bar other than the last one of an aggregated history is being converted.
        /// </summary>
        bool _isHistoryBar;


        /// <summary>
        /// Default settings describing this aggregation: minute source with value 1 and Last
        /// history type, both flags false, smoother types HChLSmoother and LWMA, and period 10.
        /// </summary>
        public static HistoryAggregation GetInfo()
        {
            var info = new HistoryAggregationHeikenAshi(
                HeikenAshiSource.Min,
                1,
                HistoryType.Last,
                false,
                false,
                HeikenAshiSmoosedType.HChLSmoother,
                HeikenAshiSmoosedType.LWMA,
                10);
            return info;
        }

        /// <summary>
        /// Runs once before the type is first used, so the signature and identity checks on the
        /// core assembly and this one happen before GetInfo or any processor instance.
        /// </summary>
        static HistoryProcessorHeikenAshi()
        {
            Infrastructure.LibrarySignatureChecker.EnsureSigned(typeof(Core).Assembly.Location);
            Infrastructure.LibrarySignatureChecker.EnsureSigned(typeof(HistoryProcessorHeikenAshi).Assembly.Location);
            Infrastructure.AssemblyIdentityChecker.EnsureMatches(typeof(Core).Assembly, typeof(HistoryProcessorHeikenAshi).Assembly);
        }

        /// <summary>
        /// Quote subscription is decided by the inner processor, which exists only after Initialize
        /// has run.
        /// </summary>
        public override SubscribeQuoteType? GetSubscribeQuoteType => HistoryProcessor.GetSubscribeQuoteType;

        /// <summary>
        /// Setting this replaces Smoother1 with a new smoother built from the current
        /// SmoothingPeriod, so the period must be assigned first, as Initialize does.
        /// </summary>
        private HeikenAshiSmoosedType SmoothingType1
        {
            get => smoothingType1;
            set
            {
                smoothingType1 = value;
                Smoother1 = GetSmoother(smoothingType1, SmoothingPeriod);
            }
        }

        private HeikenAshiSmoosedType SmoothingType2
        {
            get => smoothingType2;
            set
            {
                smoothingType2 = value;
                Smoother2 = GetSmoother(smoothingType2, SmoothingPeriod);
            }
        }

        /// <summary>
        /// Init HeikenAshi processor with TimedBars or TickBars type history
        /// </summary>
        /// <param name="historyRequestParameters"></param>
        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            // Passes if any of the four Heiken Ashi licence rules exists; otherwise the symbol
            // must be allowed under the free or standard rule, or a licence error with advertising
            // text is raised and the request is rejected with ArgumentException.
            if ((Core.Instance.Licences.GetLicenceRuleItem(LicenceRuleType.Heiken_Ashi_Free)
                ?? Core.Instance.Licences.GetLicenceRuleItem(LicenceRuleType.Heiken_Ashi)
                ?? Core.Instance.Licences.GetLicenceRuleItem(LicenceRuleType.Heiken_Ashi_Pro)
                ?? Core.Instance.Licences.GetLicenceRuleItem(LicenceRuleType.Heiken_Ashi_Free_Pro)) == null)
            {
                if (!Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, LicenceRuleType.Heiken_Ashi_Free)
                    && !Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, LicenceRuleType.Heiken_Ashi))
                {
                    Core.Instance.Licences.OnLicenceCheckError(Resources.Heiken_Ashi_Processor_Advertising_Text + historyRequestParameters.Aggregation.Name + Resources.Heiken_Ashi_Processor_Advertising_Link_Text, String.Empty);
                    throw new ArgumentException(Resources.HeikenAshiAggregationError);
                }
            }

            // Runs while the request still carries the Heiken Ashi aggregation, before it is
            // replaced below.
            base.Initialize(historyRequestParameters);

            if (historyRequestParameters.Aggregation is not HistoryAggregationHeikenAshi historyAggregation)
            {
                throw new InvalidOperationException(Resources.Heiken_Ashi_Processor_Invalid_Type + historyRequestParameters.Aggregation.Name);
            }

            Source = historyAggregation.Source;
            Value = historyAggregation.Value;
            SetCloseToCurrentPriceForLastBar = historyAggregation.SetCloseToCurrentPriceForLastBar;
            Smoothing = historyAggregation.Smoothing;
            // SmoothingPeriod must be set before the two smoothing types, because their setters
            // build the smoothers from it.
            SmoothingPeriod = historyAggregation.SmoothingPeriod;
            SmoothingType1 = historyAggregation.SmoothingType1;
            SmoothingType2 = historyAggregation.SmoothingType2;

            // Rewrites the request to ask for the source bars: volume bars of Value, single ticks
            // when Value is 1, tick bars of Value otherwise, and for any other source a time
            // period built from Source and Value.
            switch (Source)
            {
                case HeikenAshiSource.Volume:
                    historyRequestParameters.Aggregation = new HistoryAggregationVolume(Value);
                    break;
                case HeikenAshiSource.Tick:
                    if (Value == 1)
                    {
                        historyRequestParameters.Aggregation = new HistoryAggregationTick(historyAggregation.HistoryType);
                    }
                    else
                    {
                        historyRequestParameters.Aggregation = new HistoryAggregationTickBars(Value, historyAggregation.HistoryType);
                    }
                    break;
                default:
                    historyRequestParameters.Aggregation = new HistoryAggregationTime(new Period(Source, Value), historyAggregation.HistoryType);
                    break;
            }

            // A null result from the platform's aggregation registry aborts initialization, since
            // every other method relies on the inner processor.
            HistoryProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(historyRequestParameters);
            if (HistoryProcessor == null)
            {
                throw new InvalidOperationException(Resources.Heiken_Ashi_Processor_Interior_Aggregation_Creation_Error + historyRequestParameters.Aggregation.Name);
            }

            // Live bars from the inner processor come back through these handlers; Dispose unhooks
            // them.
            HistoryProcessor.NewHistoryItem += HistoryProcessor_NewHistoryItem;
            HistoryProcessor.HistoryItemUpdated += HistoryProcessor_HistoryItemUpdated;
        }

        /// <summary>
        /// Return aggregation exact with heiken ashi candles
        /// </summary>
        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            // Not initialized or already disposed: there is nothing to convert.
            if (HistoryProcessor == null)
            {
                return new List<IHistoryItem>();
            }

            // One-tick source: ticks are not turned into candles and the history is returned as
            // is.
            if (IsTick1)
            {
                return historyHolder.History;
            }

            var inputHistory = HistoryProcessor.AggregateHistory(historyHolder);
            var result = new List<IHistoryItem>();

            if (inputHistory.Count > 0)
            {
                _lastItem = inputHistory.LastOrDefault();

                var i = 0;
                // On the first call the first input bar only seeds _item and yields no candle, so
                // N input bars give N-1 candles before smoothing; for example five minute bars
                // give four candles.
                if (_item == null)
                {
                    _item = inputHistory[0] as HistoryItemBar;
                    i++;
                }
                // Skips the loop when the only input bar was just used as the seed.
                if (inputHistory.Count >= i + 1)
                {
                    for (; i < inputHistory.Count; i++)
                    {
                        var bar = inputHistory[i] as HistoryItemBar;
                        if (_item != null)
                        {
                            // The current candle becomes the base for the next candle's open
                            // before that candle is built.
                            _prevItem = _item;
                        }
                        // Every bar but the last is finished history, so its close is always the
                        // OHLC average; only the last bar may take its raw close when
                        // SetCloseToCurrentPriceForLastBar is on.
                        _isHistoryBar = i < inputHistory.Count - 1;
                        HistoryProcessor_NewHistoryItem(bar);
                        _isHistoryBar = false;
                        // A candle reaches the result only when both smoothers return a bar, so
                        // the first candles are dropped while the smoothers fill.
                        if (Smoothing)
                        {
                            Smoother1.AddBar(_item);
                            var _item2 = Smoother1.Smooth(_item);
                            if (_item2 != null)
                            {
                                Smoother2.AddBar(_item2);
                                _item2 = Smoother2.Smooth(_item2);
                                if (_item2 != null)
                                {
                                    result.Add(_item2);
                                }
                            }
                        }
                        else
                        {
                            result.Add(_item);
                        }
                    }
                }
            }
            else
            {
                // No new bars: the last bar seen earlier is re-applied to the current candle,
                // recomputing its prices.
                if (_lastItem is HistoryItemBar item)
                {
                    HistoryProcessor_HistoryItemUpdated(item);
                }
            }

            return result;
        }

        /// <summary>
        /// Process new level 1 quote
        /// </summary>
        public override void ProcessQuote(MessageQuote messageQuote)
        {
            // Quotes go to the inner processor, which raises the new and updated item events
            // handled below.
            HistoryProcessor?.ProcessQuote(messageQuote);
        }

        /// <summary>
        /// Correct history request start border
        /// </summary>
        public override void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters)
        {
            HistoryProcessor?.CorrectHistoryRequestBorders(historyRequestParameters);
        }

        /// <summary>
        /// Get time to generate next bar
        /// </summary>
        public override string GetTimeToNextBar()
        {
            return HistoryProcessor?.GetTimeToNextBar();
        }

        /// <summary>
        /// Dispose processor
        /// </summary>
        public override void Dispose()
        {
            // Events are unhooked before the inner processor is disposed so its events no longer
            // reach this instance; the null makes the delegating methods do nothing afterwards.
            if (HistoryProcessor != null)
            {
                HistoryProcessor.NewHistoryItem -= HistoryProcessor_NewHistoryItem;
                HistoryProcessor.HistoryItemUpdated -= HistoryProcessor_HistoryItemUpdated;
                HistoryProcessor.Dispose();
                HistoryProcessor = null;
            }
            base.Dispose();
        }

        /// <summary>
        /// Process new history item
        /// </summary>
        private void HistoryProcessor_NewHistoryItem(object sender, HistoryEventArgs e)
        {
            // One-tick source: the inner item is forwarded untouched.
            if (IsTick1)
            {
                OnNewHistoryItem(e);
                return;
            }

            if (_item != null)
            {
                _prevItem = _item;
            }

            var bar = e.HistoryItem as HistoryItemBar;

            HistoryItemBar processedBar;

            // Builds the new candle from the source bar into _item, using _prevItem for its open.
            HistoryProcessor_NewHistoryItem(bar);
            // Smoother1 takes the raw candle and Smoother2 takes Smoother1's output; an event is
            // raised only when the chain yields a bar.
            if (Smoothing)
            {
                Smoother1.AddBar(_item);
                processedBar = Smoother1.Smooth(_item);
                if (processedBar != null)
                {
                    Smoother2.AddBar(processedBar);
                    processedBar = Smoother2.Smooth(processedBar);
                }
            }
            else
            {
                processedBar = _item;
            }

            if (processedBar != null)
            {
                OnNewHistoryItem(new HistoryEventArgs { HistoryItem = processedBar });
            }
        }

        /// <summary>
        /// Process updated history item
        /// </summary>
        private void HistoryProcessor_HistoryItemUpdated(object sender, HistoryEventArgs e)
        {
            // Non-bar items are ignored; a bar update recomputes the current candle in place.
            if (e.HistoryItem is not HistoryItemBar bar)
            {
                return;
            }

            HistoryProcessor_HistoryItemUpdated(bar);

            HistoryItemBar processedBar;

            // No AddBar call here, unlike the new-item path, so an update smooths the changed
            // candle without adding another bar to the smoothers.
            if (Smoothing)
            {
                processedBar = Smoother1.Smooth(_item);
                processedBar = Smoother2.Smooth(processedBar);
            }
            else
            {
                processedBar = _item;
            }

            if (processedBar != null)
            {
                OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = processedBar });
            }
        }

        /// <summary>
        /// Process new history item
        /// </summary>
        private void HistoryProcessor_NewHistoryItem(HistoryItemBar item)
        {
            // The very first bar, with no previous candle, only becomes _prevItem and yields no
            // candle; otherwise a new candle keeps the source bar's time span and the update
            // method fills in its prices.
            if (_prevItem == null)
            {
                _prevItem = item;
                return;
            }
            _item = new HistoryItemBar { TicksLeft = item.TicksLeft, TicksRight = item.TicksRight };
            HistoryProcessor_HistoryItemUpdated(item);
        }

        /// <summary>
        /// Process HeikenAshi update tick
        /// </summary>
        private void HistoryProcessor_HistoryItemUpdated(HistoryItemBar item)
        {
            // Before any candle exists the bar just becomes the base for the next one.
            if (_item == null)
            {
                _prevItem = item;
                return;
            }

            _item.TicksRight = item.TicksRight;
            // Close is the average of the source bar's open, high, low and close, e.g. 10, 14, 8
            // and 12 give 11; a live last bar with the flag set uses the raw close instead.
            _item.Close = SetCloseToCurrentPriceForLastBar && !_isHistoryBar ? item.Close : (item.Open + item.High + item.Low + item.Close) / 4;

            // Open is the midpoint of the previous candle's open and close, e.g. 9 and 11 give 10.
            if (_prevItem != null)
            {
                _item.Open = (_prevItem.Open + _prevItem.Close) / 2;
            }
            // Must follow the open and close: high and low stretch the source range to cover the
            // candle's own open and close, so with source high 14, open 10 and close 11 the high
            // stays 14.
            _item.High = Math.Max(item.High, Math.Max(_item.Open, _item.Close));
            _item.Low = Math.Min(item.Low, Math.Min(_item.Open, _item.Close));

            // Volume, ticks, open interest and funding rate are copied from the source bar, not
            // derived.
            _item.Volume = item.Volume;
            _item.QuoteAssetVolume = item.QuoteAssetVolume;

            _item.Ticks = item.Ticks;
            _item.OpenInterest = item.OpenInterest;
            _item.FundingRate = item.FundingRate;
        }

        /// <summary>
        /// Maps each supported type to a new smoother with the given period; any other value throws
        /// NotSupportedException.
        /// </summary>
        private Smoothing.BarSmoother GetSmoother(HeikenAshiSmoosedType type, int period)
        {
            return type switch
            {
                HeikenAshiSmoosedType.SMA => new Smoothing.SimpleBarSmoother(period),
                HeikenAshiSmoosedType.EMA2 => new Smoothing.ExponentialBarSmoother(period),
                HeikenAshiSmoosedType.LWMA => new Smoothing.LWMA(period),
                HeikenAshiSmoosedType.HChLSmoother => new Smoothing.SmoothedBarSmoother(period),
                _ => throw new NotSupportedException($"{Resources.HeikenAshiSmoothingNoInteriorsError}{type}{Resources.HeikenAshiSmoothingShouldNotHappenError}")
            };
        }

        /// <summary>
        /// True only for a one-tick source, where no candles are built and items pass straight
        /// through.
        /// </summary>
        private bool IsTick1 => Source == HeikenAshiSource.Tick && Value == 1;
    }
}
