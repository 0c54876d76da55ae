/*
 * Replays a history bar as a walk through the price levels inside it: an opening trade, a run of
 * evenly spaced prices from one extreme toward the other, then a closing trade. Either the
 * configured direction or, in Auto, the bar's body sets the direction of the walk. Each quote is
 * one tick later than the one before, so the sequence keeps its order. The bar volume is split
 * evenly over all quotes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SimulationEnvironmentControls.Models.History
{
    internal sealed class EveryPriceBarQuotesConverter : HistoryQuotesConverter
    {
        private readonly EveryPriceInsideBarDirection simulationDirection;
        private readonly int tickSizeStep;

        public EveryPriceBarQuotesConverter(MessageSymbol symbol, EveryPriceInsideBarDirection simulationDirection, int simulatedCount) : base(symbol)
        {
            this.simulationDirection = simulationDirection;
            // The constructor argument named simulatedCount is stored here as the spacing between
            // simulated prices, measured in tick sizes.
            tickSizeStep = simulatedCount;
        }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> GetQuotes(IHistoryItem[] items)
        {
            if (items[0] is not HistoryItemBar barItem)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            var quotes = new List<EmulatorBasedHelper.QuotesHolder>();

            // Auto becomes Up when Close is above Open and Down otherwise, so a flat bar walks
            // down from High.
            var direction = simulationDirection == EveryPriceInsideBarDirection.Auto ? (barItem.Close > barItem.Open ? EveryPriceInsideBarDirection.Up : EveryPriceInsideBarDirection.Down) : simulationDirection;
            var step = symbol.VariableTickList.First().TickSize;
            // Example: High 101, Low 100, tick 0.25 and step 1 give 4 ticks, so 5 prices: 101,
            // 100.75, 100.5, 100.25, 100. With step 2 there are 3 prices: 101, 100.5, 100.
            var simulatedCount = (int)(Math.Round((barItem.High - barItem.Low) / step) / tickSizeStep) + 1;
            // The open and close trades add two quotes, so a volume of 70 over 5 simulated prices
            // gives 10 for each quote.
            var volume = barItem.Volume / (simulatedCount + 2);

            quotes.Add(new EmulatorBasedHelper.QuotesHolder()
            {
                Last = new Last(symbol.Id, barItem.Open, volume, barItem.TimeLeft)
            });

            switch (direction)
            {
                case EveryPriceInsideBarDirection.Down:
                    for (int i = 0; i < simulatedCount; i++)
                    {
                        quotes.Add(new EmulatorBasedHelper.QuotesHolder()
                        {
                            Last = new Last(symbol.Id, (double)(barItem.High - i * step * tickSizeStep), volume, barItem.TimeLeft.AddTicks(i + 1))
                        });
                    }
                    break;
                case EveryPriceInsideBarDirection.Up:
                    for (int i = 0; i < simulatedCount; i++)
                    {
                        quotes.Add(new EmulatorBasedHelper.QuotesHolder()
                        {
                            Last = new Last(symbol.Id, (double)(barItem.Low + i * step * tickSizeStep), volume, barItem.TimeLeft.AddTicks(i + 1))
                        });
                    }
                    break;
            }

            quotes.Add(new EmulatorBasedHelper.QuotesHolder()
            {
                Last = new Last(symbol.Id, barItem.Close, volume, barItem.TimeLeft.AddTicks(simulatedCount + 1))
            });

            return quotes;
        }
    }
}
