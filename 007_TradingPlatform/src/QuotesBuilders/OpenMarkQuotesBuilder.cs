/*
 * Emits one Mark for a bar at its Open price and start time, carrying the whole raw bar volume; a
 * first stack item that is not a bar yields nothing.
 */
namespace QuotesBuilders
{
    internal sealed class OpenMarkQuotesBuilder : QuotesBuilder
    {
        public OpenMarkQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol) : base(symbol) { }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemBar = stack[0] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (historyItemBar == null)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            return
            [
              new()
              {
                    // Volume is passed as is, without the lot limits the DOM builders apply.
                    Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id, historyItemBar.TimeLeft, historyItemBar.Open, historyItemBar.Volume)
              }
            ];
        }
    }
}
