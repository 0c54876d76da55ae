/*
 * Expands one history bar into four last-trade quotes in the order open, high, low, close, each
 * with a quarter of the bar volume. Their times are the bar start plus 0 to 3 ticks, which keeps
 * them in that order.
 */
using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SimulationEnvironmentControls.Models.History
{
    internal sealed class OhlcBarQuotesConverter : HistoryQuotesConverter
    {
        public OhlcBarQuotesConverter(MessageSymbol symbol) : base(symbol)
        {
        }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> GetQuotes(IHistoryItem[] items)
        {
            // A first item that is not a bar gives no quotes, and items after the first are
            // ignored.
            if (items[0] is not HistoryItemBar barItem)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            // Example: a bar with volume 100 gives four trades of 25 each, so the total volume is
            // kept.
            double value = barItem.Volume * 0.25;

            return new EmulatorBasedHelper.QuotesHolder[]
            {
                new EmulatorBasedHelper.QuotesHolder()
                {
                    Last = new Last(symbol.Id, barItem.Open, value, barItem.TimeLeft)
                },
                new EmulatorBasedHelper.QuotesHolder()
                {
                    Last = new Last(symbol.Id, barItem.High, value, barItem.TimeLeft.AddTicks(1))
                },
                new EmulatorBasedHelper.QuotesHolder()
                {
                    Last = new Last(symbol.Id, barItem.Low, value, barItem.TimeLeft.AddTicks(2))
                },
                new EmulatorBasedHelper.QuotesHolder()
                {
                    Last = new Last(symbol.Id, barItem.Close, value, barItem.TimeLeft.AddTicks(3))
                }
            };
        }
    }
}
