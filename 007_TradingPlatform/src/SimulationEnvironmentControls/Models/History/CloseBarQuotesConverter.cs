/*
 * Turns one history bar into a single last-trade quote at the bar's close price, with the whole
 * bar volume and the bar's start time. If the first item is not a bar, it returns no quotes.
 */
using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SimulationEnvironmentControls.Models.History
{
    internal sealed class CloseBarQuotesConverter : HistoryQuotesConverter
    {
        public CloseBarQuotesConverter(MessageSymbol symbol) : base(symbol)
        {
        }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> GetQuotes(IHistoryItem[] items)
        {
            // Only items[0] is read, so the array must hold at least one element and any later
            // items are ignored.
            if (items[0] is not HistoryItemBar barItem)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            return new EmulatorBasedHelper.QuotesHolder[]
            {
                new EmulatorBasedHelper.QuotesHolder()
                {
                    Last = new Last(symbol.Id, barItem.Close, barItem.Volume, barItem.TimeLeft)
                }
            };
        }
    }
}
