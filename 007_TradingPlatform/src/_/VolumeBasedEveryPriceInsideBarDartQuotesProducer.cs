/*
 * Walks a single bar through every price, from its High down or from its Low up, and emits one DOM
 * snapshot per step. Each ask sits a fixed spread above its bid. 낿 brackets the walk with an Open
 * snapshot before it and a Close snapshot after it. The step count comes from the bar's range, the
 * first tick size and the ticks-per-quote factor, and the bar's volume is split evenly over every
 * snapshot. Timestamps run from TimeLeft in steps of one time tick, so the snapshots stay in
 * order.
 */
namespace 냣
{
    using EmulatorBasedHelper;

    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal sealed class VolumeBasedEveryPriceInsideBarDartQuotesProducer : 난.난낝
    {
        /// <summary>
        /// How far above each bid the ask is placed, in multiples of the symbol's first tick size.
        /// </summary>
        private readonly int spreadInTicks;
        /// <summary>
        /// Up or Down fixes the walk direction; Auto infers it from the bar.
        /// </summary>
        private readonly EveryPriceInsideBarDirection direction;
        /// <summary>
        /// The number of minimal ticks between consecutive intermediate quotes, taken from the
        /// constructor's quotesCount. It divides the tick range, so it has to be nonzero.
        /// </summary>
        private readonly int quotesCountFactor;

        public VolumeBasedEveryPriceInsideBarDartQuotesProducer(
            MessageSymbol symbol,
            bool useDartQuotesProducer,
            double volumeMultiplier,
            int spreadInTicks,
            EveryPriceInsideBarDirection direction,
            int quotesCount)
            : base(symbol, useDartQuotesProducer, volumeMultiplier)
        {
            this.spreadInTicks = spreadInTicks;
            this.direction = direction;
            this.quotesCountFactor = quotesCount;
        }

        public override IEnumerable<QuotesHolder> 낿(IHistoryItem[] references)
        {
            // Only the first reference is read. A non-bar there returns an empty sequence.
            if (references[0] is not HistoryItemBar bar)
            {
                return [];
            }

            List<QuotesHolder> result = [];

            // Under Auto, a Close equal to the Open resolves to Down.
            EveryPriceInsideBarDirection direction = this.direction == EveryPriceInsideBarDirection.Auto
                ? bar.Close > bar.Open ? EveryPriceInsideBarDirection.Up : EveryPriceInsideBarDirection.Down
                : this.direction;

            // Example: High 101, Low 100 and tick size 0.25 span 4 ticks. With factor 1 the count
            // below is 5, so the walk quotes land on 100, 100.25, 100.5, 100.75 and 101. First()
            // throws if the tick list is empty.
            double minimalPriceStep = this.낒낭냛.VariableTickList.First().TickSize;

            // calculate needed quotes count to reach bar high and low
            int quotesCount = (int)(Math.Round((bar.High - bar.Low) / minimalPriceStep) / this.quotesCountFactor) + 1;

            // calculate quotes sizes
            double quotesSize = this.낿((double.IsNaN(bar.Volume) ? bar.Ticks : bar.Volume) / (quotesCount + 2));

            // The divisor quotesCount + 2 above counts this opening snapshot, the walk and the
            // closing one. For example, volume 700 with 5 walk quotes gives 100 per quote before
            // 낿.
            result.Add(new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = this.낒낭냛.Id,
                    QuoteTime = bar.TimeLeft,
                    Bids =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = bar.Open,
                            Size = quotesSize
                        }
                    ],
                    Asks =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = bar.Open + this.spreadInTicks * minimalPriceStep,
                            Size = quotesSize
                        }
                    ]
                }
            });

            // Any value other than Up or Down adds no intermediate quotes, though the size
            // computed above still assumes quotesCount of them.
            switch (direction)
            {
                case EveryPriceInsideBarDirection.Down:
                    for (int i = 0; i < quotesCount; i++)
                    {
                        // Each price is computed from i instead of being added up step by step, so
                        // rounding error does not build up along the walk. At i = 0 the price sits
                        // exactly at High.
                        double quoteStep = bar.High - i * this.quotesCountFactor * minimalPriceStep;
                        result.Add(new QuotesHolder
                        {
                            Dom = new DomWrapper
                            {
                                SymbolId = this.낒낭냛.Id,
                                QuoteTime = bar.TimeLeft.AddTicks(i + 1),
                                Bids =
                                [
                                    new()
                                    {
                                        Id = g.qf.너냲(),
                                        Price = quoteStep,
                                        Size = quotesSize
                                    }
                                ],
                                Asks =
                                [
                                    new()
                                    {
                                        Id = g.qf.너냲(),
                                        Price = quoteStep + this.spreadInTicks * minimalPriceStep,
                                        Size = quotesSize
                                    }
                                ]
                            }
                        });
                    }
                    break;
                case EveryPriceInsideBarDirection.Up:
                    for (int i = 0; i < quotesCount; i++)
                    {
                        // i = 0 is exactly at Low, and the price rises quotesCountFactor ticks per quote.
                        double quoteStep = bar.Low + i * this.quotesCountFactor * minimalPriceStep;
                        result.Add(new QuotesHolder
                        {
                            Dom = new DomWrapper
                            {
                                SymbolId = this.낒낭냛.Id,
                                QuoteTime = bar.TimeLeft.AddTicks(i + 1),
                                Bids =
                                [
                                    new()
                                    {
                                        Id = g.qf.너냲(),
                                        Price = quoteStep,
                                        Size = quotesSize
                                    }
                                ],
                                Asks =
                                [
                                    new()
                                    {
                                        Id = g.qf.너냲(),
                                        Price = quoteStep + this.spreadInTicks * minimalPriceStep,
                                        Size = quotesSize
                                    }
                                ]
                            }
                        });
                    }
                    break;
            }

            // The closing snapshot sits at offset quotesCount + 1 from TimeLeft, one time tick
            // after the last walk quote.
            result.Add(new QuotesHolder
            {
                Dom = new DomWrapper
                {
                    SymbolId = this.낒낭냛.Id,
                    QuoteTime = bar.TimeLeft.AddTicks(quotesCount + 1),
                    Bids =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = bar.Close,
                            Size = quotesSize
                        }
                    ],
                    Asks =
                    [
                        new()
                        {
                            Id = g.qf.너냲(),
                            Price = bar.Close + this.spreadInTicks * minimalPriceStep,
                            Size = quotesSize
                        }
                    ]
                }
            });

            return result;
        }
    }
}
