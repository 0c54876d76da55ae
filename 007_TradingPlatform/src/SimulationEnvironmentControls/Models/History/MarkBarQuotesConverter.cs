/*
 * Turns one history bar into a single mark-price quote at the bar's close, with the full bar
 * volume and the bar's start time. If the first item is not a bar, the result is empty.
 */
using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SimulationEnvironmentControls.Models.History
{
    internal sealed class MarkBarQuotesConverter : HistoryQuotesConverter
    {
        public MarkBarQuotesConverter(MessageSymbol symbol) : base(symbol)
        {
        }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> GetQuotes(IHistoryItem[] items)
        {
            // Only the first element is examined, so the array must not be empty.
            if (items[0] is not HistoryItemBar barItem)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            return new EmulatorBasedHelper.QuotesHolder[]
            {
                new EmulatorBasedHelper.QuotesHolder()
                {
                    Mark = new Mark(symbol.Id, barItem.TimeLeft, barItem.Close, barItem.Volume)
                }
            };
        }
    }
}
