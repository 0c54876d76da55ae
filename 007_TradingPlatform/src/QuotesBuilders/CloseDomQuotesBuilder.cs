/*
 * Turns one bar into a single DOM snapshot quoted at the bar's close: the ask sits at Close and
 * the bid sits a configured number of ticks below it. Both sides share one normalized size taken
 * from the bar's volume, or from its tick count when volume is NaN. A first stack item that is not
 * a bar yields no quotes.
 */
namespace QuotesBuilders
{
    using EmulatorBasedHelper;

    internal sealed class CloseDomQuotesBuilder : VolumeQuotesBuilder
    {
        /// <summary>
        /// Spread in ticks between ask and bid; zero puts both sides at the same price.
        /// </summary>
        private readonly int _offsetInTicks;

        public CloseDomQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol, bool fixedVolume, double volume,
            int offsetBetweenBidAndAskInTicks)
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

            // Computed once and reused for both sides, so bid and ask always carry equal size.
            var portionOfVolume = NormalizeVolume(double.IsNaN(historyItemBar.Volume) ? historyItemBar.Ticks : historyItemBar.Volume);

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
                              // The tick size comes from the first VariableTickList entry only.
                              // For example, Close 100.00 with offset 2 and tick 0.25 gives a bid
                              // of 99.50.
                              Id = IdGenerator.NewId(),
                              Price = historyItemBar.Close - (_offsetInTicks * Symbol.VariableTickList.First().TickSize),
                              Size = portionOfVolume
                          }
                      ],
                      Asks =
                      [
                          new()
                          {
                              Id = IdGenerator.NewId(),
                              Price = historyItemBar.Close,
                              Size = portionOfVolume
                          }
                      ]
                  }
              }
            ];
        }
    }
}
