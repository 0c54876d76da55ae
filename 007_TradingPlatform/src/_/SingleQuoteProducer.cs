/*
 * Builds one DOM snapshot from two history bars. The bid is at the first bar's Open and the ask at
 * the second bar's Open. Each side is sized from its bar's volume, or from the tick count when the
 * volume is NaN, and that value is passed through 낿.
 */
namespace 냣
{
    using EmulatorBasedHelper;

    using System.Collections.Generic;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    internal sealed class SingleQuoteProducer : 난.난낝
    {
        public SingleQuoteProducer(
            MessageSymbol symbol,
            bool useDartQuotesProducer,
            double volumeMultiplier)
            : base(symbol, useDartQuotesProducer, volumeMultiplier)
        {
        }

        /// <summary>
        /// At least two references are needed. A non-bar at either of the first two indexes yields
        /// an empty sequence, and a shorter array throws.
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

            return
            [
                new QuotesHolder
                {
                    // QuoteTime is not set here, unlike the other producers, which stamp their
                    // snapshots from the bar's TimeLeft.
                    Dom = new DomWrapper
                    {
                        SymbolId = this.낒낭냛.Id,
                        Bids =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = firstBar.Open,
                                Size = this.낿(double.IsNaN(firstBar.Volume) ? firstBar.Ticks : firstBar.Volume)
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = g.qf.너냲(),
                                Price = secondBar.Open,
                                Size = this.낿(double.IsNaN(secondBar.Volume) ? secondBar.Ticks : secondBar.Volume)
                            }
                        ]
                    }
                }
            ];
        }
    }
}
