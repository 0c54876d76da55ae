/*
 * Produces a single snapshot per bar with the bid at Close and the ask a fixed number of ticks
 * above it. Both sides are sized from the bar's volume, or its tick count when the volume is NaN.
 * Only the first reference is read, and a non-bar there gives an empty sequence.
 */
namespace 냣
{
    using EmulatorBasedHelper;

    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    
    internal sealed class SpreadQuoteProducer : 난.난낝
    {
        /// <summary>
        /// The ask's offset from the bid, in multiples of the symbol's first tick size. Zero puts
        /// both sides at Close, and a negative value puts the ask below the bid.
        /// </summary>
        private readonly int spreadInTicks;

        public SpreadQuoteProducer(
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
                                Price = bar.Close,
                                Size = quoteSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                // Example: Close 100, spread 2 and tick size 0.25 give an ask of
                                // 100.5. First() throws if the tick list is empty.
                                Id = g.qf.너냲(),
                                Price = bar.Close + this.spreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quoteSize
                            }
                        ]
                    }
                }
            ];
        }
    }
}
