/*
 * Turns one bar into a single DOM snapshot at its opening price and start time: the ask sits at
 * Open and the bid a configured number of ticks below it. Both sides get the full normalized bar
 * volume, falling back to the tick count when volume is NaN. A first stack item that is not a bar
 * yields nothing.
 */
namespace QuotesBuilders
{
    using EmulatorBasedHelper;

    internal sealed class OpenDomQuotesBuilder : VolumeQuotesBuilder
    {
        /// <summary>
        /// Bid offset below the ask, counted in ticks of the first VariableTickList entry.
        /// </summary>
        private readonly int _offsetInTicks;

        public OpenDomQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol, bool fixedVolume, double volume, int offsetBetweenBidAndAskInTicks)
            : base(symbol, fixedVolume, volume)
        {
            _offsetInTicks = offsetBetweenBidAndAskInTicks;
        }

        public override IEnumerable<QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemBar = stack[0] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (historyItemBar == null)
            {
                return Array.Empty<QuotesHolder>();
            }

            return
            [
                new()
                {
                    Dom = new DomWrapper
                    {
                        SymbolId = Symbol.Id,
                        QuoteTime = historyItemBar.TimeLeft,
                        Bids =
                        [
                            new()
                            {
                                // Size is normalized separately for each side but from the same
                                // input, so both sides match. For example, volume 7.3 with LotStep
                                // 0.5, within the lot limits, becomes 7.0.
                                Id = IdGenerator.NewId(),
                                Price = historyItemBar.Open - (_offsetInTicks * Symbol.VariableTickList.First().TickSize),
                                Size = NormalizeVolume(double.IsNaN(historyItemBar.Volume) ? historyItemBar.Ticks : historyItemBar.Volume)
                            }
                        ],
                        Asks =
                        [
                            new()
                            {
                                Id = IdGenerator.NewId(),
                                Price = historyItemBar.Open,
                                Size = NormalizeVolume(double.IsNaN(historyItemBar.Volume) ? historyItemBar.Ticks : historyItemBar.Volume)
                            }
                        ]
                    }
                }
            ];
        }
    }
}
