/*
 * Passes a recorded trade through as a quote. If the first stack item is a HistoryItemLast, it
 * becomes one Last quote with the same price, volume, time, aggressor flag, buyer and seller,
 * tagged with this builder's symbol id. Any other item type yields no quotes.
 */
namespace QuotesBuilders
{
    using EmulatorBasedHelper;

    internal sealed class LastQuotesBuilder : QuotesBuilder
    {
        public LastQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol)
            : base(symbol)
        {
        }

        public override IEnumerable<QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemLast = stack[0] as TradingPlatform.BusinessLayer.HistoryItemLast;
            if (historyItemLast == null)
            {
                return Array.Empty<QuotesHolder>();
            }

            return
            [
              new()
              {
                    // Volume is copied raw, with no lot normalization.
                    Last = new TradingPlatform.BusinessLayer.Last(Symbol.Id, historyItemLast.Price, historyItemLast.Volume, historyItemLast.TimeLeft)
                    {
                        AggressorFlag = historyItemLast.AggressorFlag,
                        Buyer = historyItemLast.Buyer,
                        Seller = historyItemLast.Seller
                    }
              }
            ];
        }
    }
}
