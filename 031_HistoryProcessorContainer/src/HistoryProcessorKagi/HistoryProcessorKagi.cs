/*
 * Builds Kagi lines from the items of an underlying tick, tick-bar or time history processor,
 * which Initialize creates from the Kagi aggregation's period. Stored history goes through
 * AggregateHistory: the base processor aggregates it, each base item is reduced to a normalized
 * close, and that close drives the Kagi logic in lGenerateHistoryItem. Live quotes are passed to
 * the base processor, and its events feed the same logic one item late through m_pendingHistory.
 * m_currentHistory is the line being extended until price reverses by at least m_reversal ticks.
 * Initialize must run first, because GetSubscribeQuoteType, CorrectHistoryRequestBorders and
 * AggregateHistory use the base processor it sets.
 */
namespace HistoryProcessorKagi
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    
using AuthenticodeExaminer;
using System.Reflection;
using System.Runtime.CompilerServices;
using RightAssembly;

    /// <summary>
    /// HistoryProcessor class for building an Kagi history based on an underlying time or tick aggregation.
    /// </summary>
    public partial class HistoryProcessorKagi : HistoryProcessor
    {
        /// <summary>
        /// Method for quick access in HistoryAggregations handling to the class instance information.
        /// </summary>
        /// <returns>
        ///     <para>A <see cref="HistoryAggregation" /> object.</para>
        /// </returns>
        public static new HistoryAggregation GetInfo()
        {
            return new HistoryAggregationKagi(Period.MIN15, HistoryType.Last, 10);
        }
        /// <summary>
        /// Runs once, before the type is first used. It checks the file signatures of the platform
        /// core assembly and of this assembly, then checks that both carry the same product and
        /// version attributes; a failed check ends the process.
        /// </summary>
        static HistoryProcessorKagi()
            {
                FileSignatureChecker.CheckFile(typeof(Core).Assembly.Location);
                FileSignatureChecker.CheckFile(typeof(HistoryProcessorKagi).Assembly.Location);
                AssemblyChecker.CheckAssemblies(typeof(Core).Assembly, typeof(HistoryProcessorKagi).Assembly);
            }
        /// <summary>
        /// Set by Initialize and set to null by Dispose; its NewHistoryItem and HistoryItemUpdated
        /// events drive the live Kagi updates.
        /// </summary>
        private IHistoryProcessor m_baseHistoryProcessor;

        private Symbol m_symbol;
        /// <summary>
        /// Smallest move against the current line, in whole ticks, that starts a new line in the
        /// opposite direction.
        /// </summary>
        private int m_reversal;
        /// <summary>
        /// Divisor that turns a price difference into a tick count; a zero value makes the decimal
        /// division in lGenerateHistoryItem throw DivideByZeroException.
        /// </summary>
        private double m_tickSize;
        /// <summary>
        /// Picks which price of a tick item becomes the close: Ask, Bid or their midpoint; any
        /// other value gives a close of 0.
        /// </summary>
        private HistoryType m_historyType;
        /// <summary>
        /// The line being extended. It stays null until the first normalized item arrives, and it
        /// is the object returned when a line starts and sent with HistoryItemUpdated when a line
        /// is extended.
        /// </summary>
        private HistoryItemBar m_currentHistory;
        /// <summary>
        /// The newest base item not yet folded into the Kagi state; it is processed only when the
        /// base processor reports the next new item, so only items the base processor has moved
        /// past build lines.
        /// </summary>
        private IHistoryItem m_pendingHistory;

        /// <summary>
        /// Indicates type of quotes that need subscribe from data source for appropriate work through current <see cref="HistoryProcessor" />.
        /// </summary>
        public override SubscribeQuoteType? GetSubscribeQuoteType => m_baseHistoryProcessor.GetSubscribeQuoteType;

        /// <summary>
        /// This class constructor.
        /// </summary>
        public HistoryProcessorKagi()
        {
            // Allows day-opening resets, which lGenerateHistoryItem detects through
            // IsResetRequired before it extends a line.
            this.IsResetOnDayOpeningAllowed = true;
        }

        /// <summary>
        /// The HistoryProcessorKagi initialization method.
        /// The history request parameters are sets through this method.
        /// </summary>
        /// <param name="historyRequestParameters">Object that contains common and system information for history request.</param>
        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            checkStatus();
            base.Initialize(historyRequestParameters);

            // base.Initialize has already run at this point, so a wrong aggregation type is
            // rejected only after the base class has taken the parameters.
            var rangeAggregationKagi = historyRequestParameters.Aggregation as HistoryAggregationKagi;

            if (rangeAggregationKagi == null)
            {
                throw new InvalidOperationException($"This history processor can not be subscribed for the history and will not provide history. Check this processor aggregation class, it must be inherited from the required aggregation class instead of {historyRequestParameters.Aggregation.Name}");
            }

            // Reversal and history type are copied from the aggregation, and tick size from the
            // symbol, so later quote handling does not read the request again.
            this.m_historyType = rangeAggregationKagi.HistoryType;
            this.m_reversal = rangeAggregationKagi.Reversal;

            this.m_symbol = historyRequestParameters.Symbol;
            this.m_tickSize = historyRequestParameters.Symbol.TickSize;

            var period = rangeAggregationKagi.Period;

            HistoryAggregation pHistoryAggregation = null;
            // A tick period with multiplier 1 maps to plain tick history, a tick period with
            // multiplier N maps to bars of N ticks, and any other base period maps to time bars of
            // the same period; for example, the MIN15 default from GetInfo yields 15-minute time
            // bars.
            if (period.BasePeriod == BasePeriod.Tick)
            {
                if (period.PeriodMultiplier == 1)
                {
                    pHistoryAggregation = new HistoryAggregationTick(rangeAggregationKagi.HistoryType);
                }
                else
                {
                    pHistoryAggregation = new HistoryAggregationTickBars(period.PeriodMultiplier, rangeAggregationKagi.HistoryType);
                }
            }
            else
            {
                pHistoryAggregation = new HistoryAggregationTime(period, rangeAggregationKagi.HistoryType);
            }

            // The base processor receives the request from Copy with only its aggregation
            // replaced, so it reads the same symbol and time range as this processor.
            var baseHistoryRequestParameters = historyRequestParameters.Copy;

            baseHistoryRequestParameters.Aggregation = pHistoryAggregation;

            // The platform's aggregation registry builds the base processor; a null result means
            // no processor exists for the derived aggregation, and Initialize throws.
            this.m_baseHistoryProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(baseHistoryRequestParameters);

            if (this.m_baseHistoryProcessor == null)
            {
                throw new InvalidOperationException($"Can't create a History Processor for {period}");
            }

            // These handlers are the only route by which live data reaches the Kagi logic.
            this.m_baseHistoryProcessor.NewHistoryItem += this.onNewHistoryProcessorNewHistoryItem;
            this.m_baseHistoryProcessor.HistoryItemUpdated += this.onNewHistoryProcessorItemUpdated;
        }

        /// <summary>
        /// This method disposes of the HistoryProcessorKagi resources.
        /// </summary>
        public override void Dispose()
        {
            // The null check makes Dispose before Initialize, or a second Dispose, skip the base
            // processor. Unsubscribing before disposing stops late events from touching state this
            // instance no longer uses.
            if (this.m_baseHistoryProcessor != null)
            {
                this.m_baseHistoryProcessor.NewHistoryItem -= this.onNewHistoryProcessorNewHistoryItem;
                this.m_baseHistoryProcessor.HistoryItemUpdated -= this.onNewHistoryProcessorItemUpdated;

                this.m_baseHistoryProcessor.Dispose();
                this.m_baseHistoryProcessor = null;
            }

            base.Dispose();
        }

        /// <summary>
        /// Corrects history request borders before subscribe to history.
        /// </summary>
        /// <param name="historyRequestParameters">The history request parameters container for the current instrument and period.</param>
        public override void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters)
        {
            // The base processor requests the underlying history, so it decides the request
            // borders.
            m_baseHistoryProcessor.CorrectHistoryRequestBorders(historyRequestParameters);
        }

        /// <summary>
        /// The main method that processes a history array.
        /// </summary>
        /// <param name="historyHolder">The container with a base history array for aggregation.</param>
        /// <returns>
        /// <para>The returned <see cref="IList{IHistoryItem}" /> collection with aggregated history items.</para>
        /// </returns>
        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if (historyHolder == null)
            {
                throw new ArgumentNullException(nameof(historyHolder));
            }

            if (historyHolder.History == null)
            {
                throw new ArgumentNullException(nameof(historyHolder.History));
            }

            // The base processor turns the raw history into its own items; a null or empty result
            // yields an empty Kagi list and leaves the Kagi state unchanged.
            var baseHistory = m_baseHistoryProcessor.AggregateHistory(historyHolder);

            if (baseHistory == null || baseHistory.Count == 0)
            {
                return new List<IHistoryItem>();
            }

            var retHistory = new List<IHistoryItem>();
            // Every base item except the last is folded in. Only items that start a line return a
            // bar, so the list holds one entry per line, and lines extended later are changed in
            // place inside the list.
            for (var i = 0; i < baseHistory.Count - 1; i++)
            {
                var tempHistoryItem = baseHistory[i];

                var tempHistoryItemBar = this.lGenerateHistoryItem(tempHistoryItem);

                if (tempHistoryItemBar != null)
                {
                    retHistory.Add(tempHistoryItemBar);
                }
            }

            // The last base item is added now only while loading is unfinished and the item counts
            // as complete. Otherwise it becomes pending and is folded in when the first live
            // NewHistoryItem arrives. Example: a 15-minute bar at 10:00 with ToTime 10:10 ends at
            // 10:15, which is after 10:10, so it waits.
            var lastBaseHistoryItem = baseHistory.Last();

            if (historyHolder.ProgressPercent != 100 &&
                lNeedToAddBarToHistory(historyHolder.RequestParameters, lastBaseHistoryItem))
            {

                var tempHistoryItemBar = this.lGenerateHistoryItem(lastBaseHistoryItem);

                if (tempHistoryItemBar != null)
                {
                    retHistory.Add(tempHistoryItemBar);
                }
            }
            else
            {
                this.m_pendingHistory = lastBaseHistoryItem;
            }

            return retHistory;
        }

        /// <summary>
        /// Processes new incoming quote.
        /// </summary>
        /// <param name="messageQuote">Message quote with new incoming data.</param>
        public override void ProcessQuote(MessageQuote messageQuote)
        {
            // The null-conditional call drops quotes that arrive before Initialize or after
            // Dispose.
            this.m_baseHistoryProcessor?.ProcessQuote(messageQuote);
        }

        /// <summary>
        /// Used on a reset. It first sets the High and Low of the old line to its Open–Close span,
        /// then starts a line from the old close to the new close, whatever the size of the move,
        /// and makes that line current.
        /// </summary>
        private HistoryItemBar buildKagi(IHistoryItem history, NormalizedHistoryItem newHistory)
        {
            m_currentHistory.High = Math.Max(m_currentHistory.Open, m_currentHistory.Close);
            m_currentHistory.Low = Math.Min(m_currentHistory.Open, m_currentHistory.Close);

            var nextKagi = new HistoryItemBar
            {
                TicksLeft = history.TicksLeft,
                TicksRight = newHistory.RightBorderTicks,
                Volume = newHistory.Volume,
                QuoteAssetVolume = newHistory.QuoteAssetVolume,
                Ticks = newHistory.Ticks,
                Open = m_currentHistory.Close,
                Close = newHistory.Close,
                High = Math.Max(m_currentHistory.Close, newHistory.Close),
                Low = Math.Min(m_currentHistory.Close, newHistory.Close),

                OpenInterest = newHistory.OpenInterest,
                FundingRate = newHistory.FundingRate,
            };
            m_currentHistory = nextKagi;
            return nextKagi;
        }

        /// <summary>
        /// Returns a new bar when a line starts (first item, reset or reversal) and null when the
        /// current line was only extended; callers treat null as an update of m_currentHistory.
        /// Item types that cannot be normalized return null and leave the state unchanged.
        /// </summary>
        private HistoryItemBar lGenerateHistoryItem(IHistoryItem pHistoryItem)
        {
            if (!this.lGetNormalizedHistoryItem(pHistoryItem, out var normalizedItem))
            {
                return null;
            }

            // The reset check needs an existing line, so it runs before the first-item case.
            if (this.m_currentHistory != null && this.IsResetRequired(m_currentHistory.TicksLeft, pHistoryItem.TicksLeft))
            {
                return this.buildKagi(pHistoryItem, normalizedItem);
            }

            // The first item starts a zero-length line with Open, Close, High and Low all equal,
            // so the next item takes the flat branch at the end of this method.
            if (this.m_currentHistory == null)
            {
                m_currentHistory = new HistoryItemBar()
                {
                    TicksLeft = pHistoryItem.TicksLeft,
                    TicksRight = normalizedItem.RightBorderTicks,

                    Volume = normalizedItem.Volume,
                    QuoteAssetVolume = normalizedItem.QuoteAssetVolume,
                    Ticks = normalizedItem.Ticks,

                    Open = normalizedItem.Close,
                    Close = normalizedItem.Close,
                    High = normalizedItem.Close,
                    Low = normalizedItem.Close,

                    OpenInterest = normalizedItem.OpenInterest,
                    FundingRate = normalizedItem.FundingRate,
                };
                return m_currentHistory;
            }

            // The price move is computed in decimal to avoid binary rounding, and the int cast
            // truncates toward zero. Example: with close 100.00, tick 0.01 and a new close of
            // 99.96, the move is -4 ticks, which is a reversal when m_reversal is 3 or less; a
            // close of 99.975 gives -2.5, which truncates to -2.
            var difference = (int)(((decimal)normalizedItem.Close - (decimal)m_currentHistory.Close) / (decimal)this.m_tickSize);

            // Rising line: a fall of at least m_reversal ticks starts a falling line from the old
            // close down to the new close.
            if (m_currentHistory.Close > m_currentHistory.Open)
            {
                if (difference <= -m_reversal)
                {
                    var newKagi = new HistoryItemBar()
                    {
                        TicksLeft = pHistoryItem.TicksLeft,
                        TicksRight = normalizedItem.RightBorderTicks,

                        Volume = normalizedItem.Volume,
                        QuoteAssetVolume = normalizedItem.QuoteAssetVolume,
                        Ticks = normalizedItem.Ticks,

                        Open = m_currentHistory.Close,
                        Close = normalizedItem.Close,
                        High = m_currentHistory.Close,
                        Low = normalizedItem.Close,

                        OpenInterest = normalizedItem.OpenInterest,
                        FundingRate = normalizedItem.FundingRate,
                    };

                    // The finished line's High and Low are reset to its Open–Close span before the
                    // new line becomes current.
                    m_currentHistory.High = Math.Max(m_currentHistory.Open, m_currentHistory.Close);
                    m_currentHistory.Low = Math.Min(m_currentHistory.Open, m_currentHistory.Close);

                    m_currentHistory = newKagi;

                    return newKagi;
                }

                // Without a reversal, the line grows: the right border always moves, the close
                // rises only on a new high, and smaller pullbacks change only the accumulated
                // volume, ticks, open interest and funding rate.
                m_currentHistory.TicksRight = normalizedItem.RightBorderTicks;

                if (m_currentHistory.Close < normalizedItem.Close)
                {
                    m_currentHistory.High = m_currentHistory.Close = normalizedItem.Close;
                }

                m_currentHistory.Volume += normalizedItem.Volume;
                m_currentHistory.QuoteAssetVolume += normalizedItem.QuoteAssetVolume;
                m_currentHistory.Ticks += normalizedItem.Ticks;
                m_currentHistory.OpenInterest = normalizedItem.OpenInterest;
                m_currentHistory.FundingRate = normalizedItem.FundingRate;
                return null;
            }

            // Falling line: this mirrors the rising case, so a rise of at least m_reversal ticks
            // starts a rising line, and the close moves only on a new low.
            if (this.m_currentHistory.Close < this.m_currentHistory.Open)
            {
                if (difference >= m_reversal)
                {
                    var newKagi = new HistoryItemBar()
                    {
                        TicksLeft = pHistoryItem.TicksLeft,
                        TicksRight = normalizedItem.RightBorderTicks,

                        Volume = normalizedItem.Volume,
                        QuoteAssetVolume = normalizedItem.QuoteAssetVolume,
                        Ticks = normalizedItem.Ticks,

                        Open = m_currentHistory.Close,
                        Close = normalizedItem.Close,
                        High = normalizedItem.Close,
                        Low = m_currentHistory.Close,

                        OpenInterest = normalizedItem.OpenInterest,
                        FundingRate = normalizedItem.FundingRate,
                    };

                    m_currentHistory.High = Math.Max(m_currentHistory.Open, m_currentHistory.Close);
                    m_currentHistory.Low = Math.Min(m_currentHistory.Open, m_currentHistory.Close);

                    m_currentHistory = newKagi;

                    return newKagi;
                }

                m_currentHistory.TicksRight = normalizedItem.RightBorderTicks;

                if (m_currentHistory.Close > normalizedItem.Close)
                {
                    m_currentHistory.Low = m_currentHistory.Close = normalizedItem.Close;
                }

                this.m_currentHistory.Volume += normalizedItem.Volume;
                this.m_currentHistory.QuoteAssetVolume += normalizedItem.QuoteAssetVolume;
                this.m_currentHistory.Ticks += normalizedItem.Ticks;
                this.m_currentHistory.OpenInterest = normalizedItem.OpenInterest;
                this.m_currentHistory.FundingRate = normalizedItem.FundingRate;
                return null;
            }

            // Flat line, where Open equals Close (for example, right after the first item): the
            // close follows any new price with no reversal threshold, which gives the line its
            // first direction.
            m_currentHistory.TicksRight = normalizedItem.RightBorderTicks;

            m_currentHistory.Close = normalizedItem.Close;
            m_currentHistory.High = Math.Max(m_currentHistory.Open, m_currentHistory.Close);
            m_currentHistory.Low = Math.Min(m_currentHistory.Open, m_currentHistory.Close);

            m_currentHistory.Volume += normalizedItem.Volume;
            m_currentHistory.QuoteAssetVolume += normalizedItem.QuoteAssetVolume;
            this.m_currentHistory.Ticks += normalizedItem.Ticks;
            this.m_currentHistory.OpenInterest = normalizedItem.OpenInterest;
            this.m_currentHistory.FundingRate = normalizedItem.FundingRate;
            return null;
        }

        /// <summary>
        /// Reduces the three supported item kinds to a close, volumes, a tick count and a right
        /// border. Bars use their own TicksRight; tick and last items use their TicksLeft. Tick
        /// items count as one tick with zero volume, and any other item type returns false.
        /// </summary>
        private bool lGetNormalizedHistoryItem(IHistoryItem pHistoryItem, out NormalizedHistoryItem pNormalizedHistoryItem)
        {
            switch (pHistoryItem)
            {
                case HistoryItemBar historyItemBar:
                    pNormalizedHistoryItem = new NormalizedHistoryItem
                    {
                        Close = historyItemBar.Close,

                        Volume = historyItemBar.Volume,
                        QuoteAssetVolume = historyItemBar.QuoteAssetVolume,
                        Ticks = historyItemBar.Ticks,

                        RightBorderTicks = historyItemBar.TicksRight,

                        OpenInterest = historyItemBar.OpenInterest,

                        FundingRate = historyItemBar.FundingRate,
                    };
                    return true;

                case HistoryItemTick pHistoryItemTick:
                    pNormalizedHistoryItem = new NormalizedHistoryItem
                    {
                        Close = this.m_historyType switch
                        {
                            HistoryType.Ask => pHistoryItemTick.Ask,
                            HistoryType.Bid => pHistoryItemTick.Bid,
                            HistoryType.Midpoint => (pHistoryItemTick.Ask + pHistoryItemTick.Bid) / 2,
                            _ => 0,
                        },

                        Volume = 0,
                        QuoteAssetVolume = 0,
                        Ticks = 1,

                        RightBorderTicks = pHistoryItemTick.TicksLeft,
                    };
                    return true;

                case HistoryItemLast historyItemLast:
                    pNormalizedHistoryItem = new NormalizedHistoryItem
                    {
                        Close = historyItemLast.Price,

                        Volume = historyItemLast.Volume,
                        Ticks = 1,

                        RightBorderTicks = historyItemLast.TicksLeft,

                        OpenInterest = historyItemLast.OpenInterest,

                        QuoteAssetVolume = historyItemLast.QuoteAssetVolume,
                    };
                    return true;

                default:
                    pNormalizedHistoryItem = null;
                    return false;
            }
        }

        /// <summary>
        /// Decides whether the last stored base item can be treated as complete.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static bool lNeedToAddBarToHistory(HistoryRequestParameters requestParameters, IHistoryItem newHistoryItem)
        {
            if (!(newHistoryItem is HistoryItemBar bar))
            {
                // при хистори не по барам актуальные значения определить невозможно, добавление происходит в любом случае
                return true;
            }

            switch (requestParameters.Aggregation)
            {
                // A tick bar is complete once it holds the aggregation's TicksCount ticks.
                case HistoryAggregationTickBars tickBarAggregation:
                    {
                        return bar.Ticks >= tickBarAggregation.TicksCount;
                    }
                // A time bar is complete when its start plus one period is not after the request's
                // ToTime.
                case HistoryAggregationTime timeAggregation:
                    {
                        var barEnd = bar.TicksLeft + timeAggregation.Period.Ticks;

                        return barEnd <= requestParameters.ToTime.Ticks;
                    }
                default:
                    {
                        return true;
                    }
            }
        }

        /// <summary>
        /// A new base item means the pending one is complete. The pending item is folded in,
        /// raising NewHistoryItem if it started a line or HistoryItemUpdated with the current line
        /// if it extended one; then the new item becomes pending. The first event finds nothing
        /// pending and only stores the item.
        /// </summary>
        private void onNewHistoryProcessorNewHistoryItem(object sender, HistoryEventArgs args)
        {
            if (this.m_pendingHistory != null)
            {
                var tempHistoryBar = this.lGenerateHistoryItem(this.m_pendingHistory);

                if (tempHistoryBar != null)
                {
                    this.OnNewHistoryItem(new HistoryEventArgs { HistoryItem = tempHistoryBar });
                }
                else
                {
                    this.OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = m_currentHistory });
                }
            }

            this.m_pendingHistory = args.HistoryItem;
        }

        /// <summary>
        /// Updates to a still-forming base item only replace the pending item; no Kagi event is
        /// raised until the next new item.
        /// </summary>
        private void onNewHistoryProcessorItemUpdated(object sender, HistoryEventArgs args)
        {
            this.m_pendingHistory = args.HistoryItem;
        }

        /// <summary>
        /// Common shape of a base item, holding only the values the Kagi logic reads.
        /// </summary>
        private class NormalizedHistoryItem
        {
            public long RightBorderTicks { get; set; }
            public double Close { get; set; }
            public double Volume { get; set; }
            public double QuoteAssetVolume { get; set; }
            public long Ticks { get; set; }
            public double OpenInterest { get; set; }
            public double FundingRate { get; set; }

            /// <summary>
            /// NaN marks values the source item does not carry; last items leave FundingRate as
            /// NaN, and tick items leave OpenInterest and FundingRate as NaN. The line then takes
            /// NaN for those values, because they are assigned rather than summed.
            /// </summary>
            public NormalizedHistoryItem()
            {
                this.OpenInterest = double.NaN;
                this.FundingRate = double.NaN;
                this.QuoteAssetVolume = double.NaN;
            }
        }
    }
}
