/*
 * Turns one history bar into a single last-trade quote at the bar's open price, with the whole bar
 * volume and the bar's start time. If the first item is not a bar, it returns nothing.
 */
using System;
using System.Collections.Generic;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SimulationEnvironmentControls.Models.History
{
    internal sealed class OpenBarQuotesConverter : HistoryQuotesConverter
    {
        public OpenBarQuotesConverter(MessageSymbol symbol) : base(symbol)
        {

        }

        public override IEnumerable<EmulatorBasedHelper.QuotesHolder> GetQuotes(IHistoryItem[] items)
        {
            // At least one item is required, and later items are ignored.
            if (items[0] is not HistoryItemBar barItem)
            {
                return Array.Empty<EmulatorBasedHelper.QuotesHolder>();
            }

            return new EmulatorBasedHelper.QuotesHolder[]
            {
                new EmulatorBasedHelper.QuotesHolder() { Last = new Last(symbol.Id, barItem.Open, barItem.Volume, barItem.TimeLeft)}
            };
        }
    }
}
