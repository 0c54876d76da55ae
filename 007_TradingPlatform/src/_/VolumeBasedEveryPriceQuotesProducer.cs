/*
 * Emits four DOM snapshots for one bar that replay its Open, High, Low and Close in that order,
 * with each ask a fixed number of ticks above its bid. Timestamps are the bar's TimeLeft plus 0 to
 * 3 time ticks. Every quote is sized at a quarter of the bar's volume, or of its tick count when
 * the volume is NaN. The four quotes together therefore carry the bar's full amount before 낿
 * scales it.
 */
namespace 냣
{
    using EmulatorBasedHelper;

    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal sealed class VolumeBasedEveryPriceQuotesProducer : 난.난낝
    {
        /// <summary>
        /// How far above each bid the ask is placed, in multiples of the symbol's first tick size.
        /// Zero makes the bid and ask equal.
        /// </summary>
        private readonly int spreadInTicks;

        public VolumeBasedEveryPriceQuotesProducer(
            MessageSymbol symbol,
            bool useDartQuotesProducer,
            double volumeMultiplier,
            int spreadInTicks)
            : base(symbol, useDartQuotesProducer, volumeMultiplier)
        {
            this.spreadInTicks = spreadInTicks;
        }

        public override IEnumerable<QuotesHolder> 낿(IHistoryItem[] references)
        {
            // Only the first reference is read. A non-bar there returns an empty sequence.
            if (references[0] is not HistoryItemBar bar)
            {
                return [];
            }

            // Example: a volume of 400 gives 100 per quote before 낿. The factor of 0.25 matches
            // the four snapshots.
            double quotesSize = this.낿((double.IsNaN(bar.Volume) ? bar.Ticks : bar.Volume) * 0.25);

            return
            [
                new QuotesHolder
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
                                // The tick size is looked up again for every quote, and First()
                                // throws if the list is empty. Example: Open 20, spread 3 and tick
                                // size 0.01 give an ask of 20.03.
                                Id = g.qf.너냲(),
                                Price = bar.Open + this.spreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quotesSize
                            }
                        ]
                    }
                },
                new QuotesHolder
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        QuoteTime = bar.TimeLeft.AddTicks(1),
                        Bids =
                        [
                            new()
                            {
                                // High always comes before Low, whichever way the bar moved.
                                Id = g.qf.너냲(),
                                Price = bar.High,
                                Size = quotesSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = bar.High + this.spreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quotesSize
                            }
                        ]
                    }
                },
                new QuotesHolder
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        QuoteTime = bar.TimeLeft.AddTicks(2),
                        Bids =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = bar.Low,
                                Size = quotesSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = bar.Low + this.spreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quotesSize
                            }
                        ]
                    }
                },
                new QuotesHolder
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        QuoteTime = bar.TimeLeft.AddTicks(3),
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
                                Price = bar.Close + this.spreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quotesSize
                            }
                        ]
                    }
                }
            ];
        }
    }
}
