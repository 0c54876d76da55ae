/*
 * Turns a pair of bars into a single one-level DOM snapshot. The first stack item supplies the bid
 * price and size, and the second supplies the ask price and size. If either item is not a
 * HistoryItemBar, no quotes are produced. Sizes go through the inherited NormalizeVolume, which
 * falls back to the bar's tick count when its volume is NaN.
 */
namespace QuotesBuilders
{
    using EmulatorBasedHelper;

    internal sealed class BidAskBarsDomQuotesBuilder : VolumeQuotesBuilder
    {
        public BidAskBarsDomQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol, bool fixedVolume, double volume)
            : base(symbol, fixedVolume, volume)
        {
        }

        public override IEnumerable<QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            // stack[0] is read as the bid-side bar.
            var historyItemBar = stack[0] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (historyItemBar == null)
            {
                return Array.Empty<QuotesHolder>();
            }

            // stack[1] is read as the ask-side bar; an array shorter than two throws
            // IndexOutOfRangeException here instead of returning empty.
            var otherHistoryItemBar = stack[1] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (otherHistoryItemBar == null)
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
                      // QuoteTime is taken from the bid bar, as in the other DOM builders.
                      QuoteTime = historyItemBar.TimeLeft,
                      Bids =
                      [
                          new()
                          {
                              // Each level gets a fresh id from IdGenerator. The bid price is the
                              // bid bar's Close, and a NaN volume falls back to Ticks before
                              // normalizing.
                              Id = IdGenerator.NewId(),
                              Price = historyItemBar.Close,
                              Size = NormalizeVolume(double.IsNaN(historyItemBar.Volume) ? historyItemBar.Ticks : historyItemBar.Volume)
                          }
                      ],
                      Asks =
                      [
                          new()
                          {
                              Id = IdGenerator.NewId(),
                              Price = otherHistoryItemBar.Close,
                              Size = NormalizeVolume(double.IsNaN(otherHistoryItemBar.Volume) ? otherHistoryItemBar.Ticks : otherHistoryItemBar.Volume)
                          }
                      ]
                  }
              }
            ];
        }
    }
}
