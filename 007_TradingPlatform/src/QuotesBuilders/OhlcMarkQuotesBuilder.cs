/*
 * Replays one bar as four Mark quotes at Open, High, Low and Close, one DateTime tick apart from
 * the bar start. Each mark carries a quarter of the raw bar volume with no lot normalization. A
 * first stack item that is not a bar yields no marks.
 */
namespace QuotesBuilders
{
    internal sealed class OhlcMarkQuotesBuilder : QuotesBuilder
    {
        public OhlcMarkQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol) : base(symbol) { }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemBar = stack[0] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (historyItemBar == null)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            // For example, volume 100 gives 25 per mark, and a NaN volume stays NaN on all four.
            var portionOfVolume = historyItemBar.Volume * 0.25;

            return
            [
              new()
              {
                    Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id, historyItemBar.TimeLeft, historyItemBar.Open, portionOfVolume)
              },
              new()
              {
                    Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id, historyItemBar.TimeLeft.AddTicks(1), historyItemBar.High, portionOfVolume)
              },
              new()
              {
                    Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id, historyItemBar.TimeLeft.AddTicks(2), historyItemBar.Low, portionOfVolume)
              },
              new()
              {
                    Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id, historyItemBar.TimeLeft.AddTicks(3), historyItemBar.Close, portionOfVolume)
              }
            ];
        }
    }
}
