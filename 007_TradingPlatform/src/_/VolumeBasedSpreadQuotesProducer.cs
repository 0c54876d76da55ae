/*
 * Produces one DOM snapshot per bar around its closing price. The bid and ask are offset
 * separately, so the spread can be lopsided. Both sides share one size taken from the bar's
 * volume, or its tick count when the volume is NaN, and the QuoteTime is the bar's TimeLeft.
 */
namespace 냣
{
    using EmulatorBasedHelper;

    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    
    internal sealed class VolumeBasedSpreadQuotesProducer : 난.난낝
    {
        /// <summary>
        /// How many first-size ticks the ask sits above Close.
        /// </summary>
        private readonly int askSpreadInTicks;
        /// <summary>
        /// How many first-size ticks the bid sits below Close. Its sign is flipped relative to the
        /// ask offset.
        /// </summary>
        private readonly int bidSpreadInTicks;

        public VolumeBasedSpreadQuotesProducer(
            MessageSymbol symbol,
            bool useDartQuotesProducer,
            double volumeMultiplier,
            int askSpreadInTicks,
            int bidSpreadInTicks)
            : base(symbol, useDartQuotesProducer, volumeMultiplier)
        {
            this.askSpreadInTicks = askSpreadInTicks;
            this.bidSpreadInTicks = bidSpreadInTicks;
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
                                // Example: Close 50, tick size 0.01, bid spread 3 and ask spread 2
                                // give a bid of 49.97 and an ask of 50.02. Zero on both sides puts
                                // them at Close.
                                Id = g.qf.너냲(),
                                Price = bar.Close - this.bidSpreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quoteSize
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = bar.Close + this.askSpreadInTicks * this.낒낭냛.VariableTickList.First().TickSize,
                                Size = quoteSize
                            }
                        ]
                    }
                }
            ];
        }
    }
}
