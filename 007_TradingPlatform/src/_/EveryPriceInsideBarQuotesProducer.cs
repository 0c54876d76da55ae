/*
 * Turns two history bars into a series of DOM snapshots that walk through every price inside the
 * bars. The first bar drives the bid side and the second drives the ask side. 낿 opens with both
 * bars' Open prices, steps each side across its High–Low range in the set or inferred direction,
 * and ends with both Close prices. The step count, step size and per-quote size all come from the
 * symbol's first tick size and the ticks-per-quote factor. Each snapshot is stamped one time tick
 * after the one before it, so the series stays in order.
 */
namespace 냣
{
    using EmulatorBasedHelper;

    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    
    internal sealed class EveryPriceInsideBarQuotesProducer : 난.난낝
    {
        /// <summary>
        /// Up or Down sets the walk for both bars. Auto lets each bar choose its own direction from
        /// its Open and Close.
        /// </summary>
        private readonly EveryPriceInsideBarDirection direction;
        /// <summary>
        /// The number of minimal ticks the price moves per intermediate quote, taken from the
        /// constructor's quotesCount. Larger values give fewer, coarser quotes. It divides the tick
        /// range, so it has to be nonzero.
        /// </summary>
        private readonly int quotesCountFactor;

        public EveryPriceInsideBarQuotesProducer(
            MessageSymbol symbol,
            bool useDartQuotesProducer,
            double volumeMultiplier,
            EveryPriceInsideBarDirection direction,
            int quotesCount)
            : base(symbol, useDartQuotesProducer, volumeMultiplier)
        {
            this.direction = direction;
            this.quotesCountFactor = quotesCount;
        }

        /// <summary>
        /// references must hold at least two items. A non-bar at index 0 or 1 returns an empty
        /// sequence, while a shorter array throws IndexOutOfRangeException.
        /// </summary>
        public override IEnumerable<QuotesHolder> 낿(IHistoryItem[] references)
        {
            if (references[0] is not HistoryItemBar firstBar)
            {
                return [];
            }

            if (references[1] is not HistoryItemBar secondBar)
            {
                return [];
            }

            List<QuotesHolder> result = [];

            // Under Auto, a bar whose Close equals its Open counts as Down, so a flat bar walks
            // from High to Low.
            EveryPriceInsideBarDirection firstBarDirection = this.direction == EveryPriceInsideBarDirection.Auto
                ? firstBar.Close > firstBar.Open ? EveryPriceInsideBarDirection.Up : EveryPriceInsideBarDirection.Down
                : this.direction;
            EveryPriceInsideBarDirection secondBarDirection = this.direction == EveryPriceInsideBarDirection.Auto
                ? secondBar.Close > secondBar.Open ? EveryPriceInsideBarDirection.Up : EveryPriceInsideBarDirection.Down
                : this.direction;

            // First() throws if the symbol has no tick entries. Only the first entry's size is
            // used, whatever the price level.
            double minimalPriceStep = this.낒낭냛.VariableTickList.First().TickSize;

            // calculate needed quotes count to reach bars high and low
            int firstBarQuotesCount = (int)(Math.Round((firstBar.High - firstBar.Low) / minimalPriceStep) / this.quotesCountFactor) + 1;
            // Example: a range of 2.75 with tick size 0.25 is 11 ticks. With factor 2, 11 / 2 =
            // 5.5, the int cast truncates it to 5, and adding 1 gives 6 quotes. The extra quote
            // covers the starting price.
            int secondBarQuotesCount = (int)(Math.Round((secondBar.High - secondBar.Low) / minimalPriceStep) / this.quotesCountFactor) + 1;

            // max quotes count
            int quotesCount = Math.Max(firstBarQuotesCount, secondBarQuotesCount);

            // calculate quotes sizes
            double firstBarQuotesSize = this.낿((double.IsNaN(firstBar.Volume) ? firstBar.Ticks : firstBar.Volume) / (quotesCount + 2));
            // The divisor quotesCount + 2 matches the number of holders emitted: one opening,
            // quotesCount intermediate and one closing. Each side's volume is spread across all of
            // them, so volume 800 with 6 intermediate quotes gives 100 per quote before 낿. A NaN
            // volume falls back to the bar's tick count.
            double secondBarQuotesSize = this.낿((double.IsNaN(secondBar.Volume) ? secondBar.Ticks : secondBar.Volume) / (quotesCount + 2));

            // The opening snapshot is stamped exactly at the first bar's TimeLeft. Every later
            // snapshot is offset from this time.
            result.Add(new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = this.낒낭냛.Id,
                    QuoteTime = firstBar.TimeLeft,
                    Bids =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = firstBar.Open,
                            Size = firstBarQuotesSize
                        }
                    ],
                    Asks =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = secondBar.Open,
                            Size = secondBarQuotesSize
                        }
                    ]
                }
            });

            // Each intermediate quote moves the price by quotesCountFactor ticks, so the walk spans
            // the bar's range.
            double firstBarPrice;
            double firstBarQuotesStep;
            double secondBarPrice;
            double secondBarQuotesStep;

            // Down starts at High and steps by a negative amount; Up starts at Low and steps by a
            // positive amount. Each bar is set up on its own, so under Auto the bid can fall while
            // the ask rises.
            switch (firstBarDirection)
            {
                case EveryPriceInsideBarDirection.Down:
                    firstBarPrice = firstBar.High;
                    firstBarQuotesStep = -minimalPriceStep * this.quotesCountFactor;
                    break;
                case EveryPriceInsideBarDirection.Up:
                    firstBarPrice = firstBar.Low;
                    firstBarQuotesStep = minimalPriceStep * this.quotesCountFactor;
                    break;
                // A direction other than Up or Down leaves this side at price zero with no step.
                default:
                    firstBarPrice = 0;
                    firstBarQuotesStep = 0;
                    break;
            }

            switch (secondBarDirection)
            {
                case EveryPriceInsideBarDirection.Down:
                    secondBarPrice = secondBar.High;
                    secondBarQuotesStep = -minimalPriceStep * this.quotesCountFactor;
                    break;
                case EveryPriceInsideBarDirection.Up:
                    secondBarPrice = secondBar.Low;
                    secondBarQuotesStep = minimalPriceStep * this.quotesCountFactor;
                    break;
                default:
                    secondBarPrice = 0;
                    secondBarQuotesStep = 0;
                    break;
            }

            // Both sides share the larger count, so every snapshot carries one bid and one ask.
            // Each price is emitted before it is advanced, so i = 0 shows the starting High or
            // Low.
            for (int i = 0; i < quotesCount; i++)
            {
                result.Add(new QuotesHolder
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        QuoteTime = firstBar.TimeLeft.AddTicks(i + 1),
                        Bids =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = firstBarPrice,
                                Size = firstBarQuotesSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = secondBarPrice,
                                Size = secondBarQuotesSize
                            }
                        ]
                    }
                });

                // A side stops stepping once its own count is reached, while the loop keeps
                // running for the wider bar.
                if (i < firstBarQuotesCount)
                {
                    firstBarPrice += firstBarQuotesStep;
                }

                if (i < secondBarQuotesCount)
                {
                    secondBarPrice += secondBarQuotesStep;
                }
            }

            // The closing snapshot sits one time tick after the last intermediate one, at offset
            // quotesCount + 1 from TimeLeft.
            result.Add(new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = this.낒낭냛.Id,
                    QuoteTime = firstBar.TimeLeft.AddTicks(quotesCount + 1),
                    Bids =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = firstBar.Close,
                            Size = firstBarQuotesSize
                        }
                    ],
                    Asks =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = secondBar.Close,
                            Size = secondBarQuotesSize
                        }
                    ]
                }
            });

            return result;
        }
    }
}
