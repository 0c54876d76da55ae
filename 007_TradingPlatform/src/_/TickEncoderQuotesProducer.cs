/*
 * Converts two bars into four DOM snapshots that replay each bar in the order Open, High, Low,
 * Close. The first bar feeds the bids and the second feeds the asks. The snapshots are stamped at
 * the first bar's TimeLeft plus 0, 1, 2 and 3 time ticks, so they stay ordered and distinct. Each
 * side's size is a quarter of its bar's volume, or of its tick count when the volume is NaN. The
 * four quotes therefore add up to the whole amount before 낿 adjusts it.
 */
namespace 냣
{
    using System.Collections.Generic;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    
    using EmulatorBasedHelper;

    internal sealed class TickEncoderQuotesProducer : 난.난낝
    {
        public TickEncoderQuotesProducer(
            MessageSymbol symbol,
            bool useDartQuotesProducer,
            double volumeMultiplier)
            : base(symbol, useDartQuotesProducer, volumeMultiplier)
        {
        }

        /// <summary>
        /// At least two references are needed. A non-bar at index 0 or 1 returns an empty sequence,
        /// while a shorter array throws IndexOutOfRangeException.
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

            double firstBarQuotesSize = this.낿((double.IsNaN(firstBar.Volume) ? firstBar.Ticks : firstBar.Volume) * 0.25);
            // Example: a volume of 1000 gives 250 per quote before 낿. The factor of 0.25 matches
            // the four snapshots built below.
            double secondBarQuotesSize = this.낿((double.IsNaN(secondBar.Volume) ? secondBar.Ticks : secondBar.Volume)* 0.25);

            return
            [
                new QuotesHolder
                {
                    // All timestamps come from the first bar's TimeLeft; the second bar's time is
                    // never read.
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
                },
                new QuotesHolder
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        QuoteTime = firstBar.TimeLeft.AddTicks(1),
                        Bids =
                        [
                            new()
                            {
                                // High always comes before Low here, whether the bar rose or fell.
                                Id = g.qf.너냲(),
                                Price = firstBar.High,
                                Size = firstBarQuotesSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = secondBar.High,
                                Size = secondBarQuotesSize
                            }
                        ]
                    }
                },
                new QuotesHolder
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        QuoteTime = firstBar.TimeLeft.AddTicks(2),
                        Bids =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = firstBar.Low,
                                Size = firstBarQuotesSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = secondBar.Low,
                                Size = secondBarQuotesSize
                            }
                        ]
                    }
                },
                new QuotesHolder
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        QuoteTime = firstBar.TimeLeft.AddTicks(3),
                        Bids =
                        [
                            new()
                            {
                                // The final snapshot leaves both sides at their bars' Close, which
                                // is where a consumer of this series ends up.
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
                }
            ];
        }
    }
}
