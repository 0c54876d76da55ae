/*
 * Produces one DOM snapshot per bar at its opening price. The bid sits at Open, and the ask sits
 * spreadInTicks multiples of the symbol's first tick size above it. Both sides are sized from the
 * bar's volume or, when the volume is NaN, its tick count.
 */
namespace 냣
{
    using EmulatorBasedHelper;

    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal sealed class VolumeBasedQuotesProducer : 난.난낝
    {
        private readonly int spreadInTicks;

        public VolumeBasedQuotesProducer(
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
            // Only the first reference is read. A non-bar there yields an empty sequence.
            if (references[0] is not HistoryItemBar bar)
            {
                return [];
            }

            double quoteSize = this.낿(double.IsNaN(bar.Volume) ? bar.Ticks : bar.Volume);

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
                                Size = quoteSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                // Example: Open 50, spread 1 and tick size 0.5 give an ask of
                                // 50.5. First() throws if the tick list is empty.
                                Id = g.qf.너냲(),
                                Price = bar.Open + this.spreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quoteSize
                            }
                        ]
                    }
                }
            ];
        }
    }
}
