/*
 * Expands one bar into a series of Mark quotes that visit the price levels inside it, emitting a
 * single price per step. The sequence is a mark at Open, then one mark per level walking from High
 * down or from Low up, then a mark at Close. The marks are spaced one DateTime tick apart from the
 * bar start. Every mark carries an equal share of the bar's raw volume.
 */
namespace QuotesBuilders
{
    internal sealed class EveryPriceMarkQuotesBuilder : QuotesBuilder
    {
        private readonly EmulatorBasedHelper.EveryPriceInsideBarDirection _priceDirection;
        /// <summary>
        /// Price ticks between consecutive marks; it is also the divisor of the level count.
        /// </summary>
        private readonly int _ticksPerInterval;
        public EveryPriceMarkQuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol,
            EmulatorBasedHelper.EveryPriceInsideBarDirection priceDirection, int ticksPerInterval) : base(symbol)
        {
            _priceDirection = priceDirection;
            _ticksPerInterval = ticksPerInterval;
        }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> Build(
            TradingPlatform.BusinessLayer.IHistoryItem[] stack)
        {
            var historyItemBar = stack[0] as TradingPlatform.BusinessLayer.HistoryItemBar;
            if (historyItemBar == null)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            var result = new List<EmulatorBasedHelper.QuotesHolder>();
            // Auto picks Up only for a bar that closed strictly above its open; otherwise the walk
            // goes Down.
            var effectivePriceDirection =
                _priceDirection == EmulatorBasedHelper.EveryPriceInsideBarDirection.Auto
                    ? historyItemBar.Close > historyItemBar.Open
                        ? EmulatorBasedHelper.EveryPriceInsideBarDirection.Up
                        : EmulatorBasedHelper.EveryPriceInsideBarDirection.Down
                    : _priceDirection;
            var tickSize = Symbol.VariableTickList.First().TickSize;
            // Counts levels from one end inclusive. For example, a range of 1.00 with tick 0.25
            // and interval 1 gives 4 + 1 = 5 levels.
            var priceLevels = (int)(Math.Round((historyItemBar.High - historyItemBar.Low) / tickSize) / _ticksPerInterval) + 1;
            // Raw volume is split over the levels plus the open and close marks, with no lot
            // normalization, so a NaN volume stays NaN. For a non-negative range, the +1 above
            // keeps the divisor at least 3.
            var portionOfVolume = historyItemBar.Volume / (priceLevels + 2);

            // The opening mark sits at the bar start with offset zero, so the walk marks begin at
            // offset one.
            result.Add(new EmulatorBasedHelper.QuotesHolder
            {
                Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id,
                    historyItemBar.TimeLeft,
                    historyItemBar.Open,
                    portionOfVolume)
            });

            switch (effectivePriceDirection)
            {
                // The walk steps by tickSize * _ticksPerInterval, matching how the level count was
                // divided by _ticksPerInterval, so it spans the whole range.
                case EmulatorBasedHelper.EveryPriceInsideBarDirection.Down:
                    for (var i = 0; i < priceLevels; i++)
                    {
                        result.Add(new EmulatorBasedHelper.QuotesHolder
                        {
                            Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id,
                                historyItemBar.TimeLeft.AddTicks(i + 1),
                                historyItemBar.High - (i * tickSize * _ticksPerInterval),
                                portionOfVolume)
                        });
                    }

                    break;

                case EmulatorBasedHelper.EveryPriceInsideBarDirection.Up:
                    for (var i = 0; i < priceLevels; i++)
                    {
                        result.Add(new EmulatorBasedHelper.QuotesHolder
                        {
                            Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id,
                                historyItemBar.TimeLeft.AddTicks(i + 1),
                                historyItemBar.Low + (i * tickSize * _ticksPerInterval),
                                portionOfVolume)
                        });
                    }

                    break;
            }

            // The final mark is at offset priceLevels + 1, one tick after the last level mark.
            result.Add(new EmulatorBasedHelper.QuotesHolder
            {
                Mark = new TradingPlatform.BusinessLayer.Mark(Symbol.Id,
                    historyItemBar.TimeLeft.AddTicks(priceLevels + 1),
                    historyItemBar.Close,
                    portionOfVolume)
            });

            return result;
        }
    }
}
