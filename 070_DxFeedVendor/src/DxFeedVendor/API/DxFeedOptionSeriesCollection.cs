/*
 * Groups option instrument profiles by expiration date in a dictionary sorted by date, so
 * iterating OptionSeries yields series from the nearest expiry to the furthest. AddOption silently
 * drops profiles that are not options or whose expiration value is zero or negative. It appends
 * every other profile to the list for its date, creating that list on first use.
 */
using System;
using System.Collections.Generic;
using com.dxfeed.ipf;
using DxFeedVendor.Utils;
using TradingPlatform.BusinessLayer;

namespace DxFeedVendor.API
{
    internal class DxFeedOptionSeriesCollection
    {
        public SortedDictionary<DateTime, IList<InstrumentProfile>> OptionSeries { get; private set; }

        public DxFeedOptionSeriesCollection()
        {
            this.OptionSeries = new SortedDictionary<DateTime, IList<InstrumentProfile>>();
        }

        public void AddOption(InstrumentProfile instrument)
        {
            if (instrument.GetSymbolType() != SymbolType.Option)
                return;

            var expiration = instrument.GetExpiration();
            if (expiration > 0)
            {
                var expirationDate = expiration.ToDxFeedDateTime();
                if (!this.OptionSeries.ContainsKey(expirationDate))
                    this.OptionSeries[expirationDate] = new List<InstrumentProfile>();

                // There is no duplicate check: adding the same profile twice lists it twice under
                // its date.
                this.OptionSeries[expirationDate].Add(instrument);
            }
        }

        internal void Clear()
        {
            if (this.OptionSeries != null)
            {
                foreach (var items in this.OptionSeries.Values)
                {
                    // The inner lists are emptied before the dictionary, so any caller still
                    // holding one of them sees it empty.
                    items?.Clear();
                }
                this.OptionSeries.Clear();
            }
        }
    }
}
