/*
 * Converts a recorded mark in the first stack item into one Mark quote that carries its time,
 * price and volume under this builder's symbol id; any other item type yields nothing.
 */
namespace QuotesBuilders
{
    using EmulatorBasedHelper;

    internal sealed class MarkQuotesBuilder : QuotesBuilder
    {
        public MarkQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol)
            : base(symbol)
        {
        }

        public override IEnumerable<QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemMark = stack[0] as TradingPlatform.BusinessLayer.HistoryItemMark;
            if (historyItemMark == null)
            {
                return Array.Empty<QuotesHolder>();
            }

            return
            [
              new()
              {
                    // The Mark constructor takes time before price.
                    Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id, historyItemMark.TimeLeft, historyItemMark.Price, historyItemMark.Volume)
              }
            ];
        }
    }
}
