/*
 * Static helpers for the option analytics panel. They build the localized combo lists for put/call
 * mode, chart type, strike filter and what-if line type, format series group names and greek
 * values, and pick a reference price or spot symbol for an underlier. Series group names get a
 * tick-count prefix so that sorting them by text orders them by expiry, and SerieGroupNameFormat
 * strips that prefix again for display.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OptionAnalyticsPanel.Business
{
    internal class OptionAnalyticsUtils
    {
        public static List<ComboItem> GetLocalizedPutCallModes()
        {
            // The combined Call & Put entry has no OptionType member of its own and carries
            // default(OptionType) as its value.
            return new List<ComboItem>
            {
                new ComboItem(loc.key("Call"), OptionType.Call),
                new ComboItem(loc.key("Put"),  OptionType.Put),
                new ComboItem(loc.key("Call & Put"), default(OptionType))
            };
        }

        public static List<ComboItem> GetLocalizedOptionChartTypes()
        {
            return new List<ComboItem>
            {
                new ComboItem(loc.key("P&L"), OptionAnalyticsChartType.PL),
                new ComboItem(loc.key("DELTA"), OptionAnalyticsChartType.Delta),
                new ComboItem(loc.key("GAMMA"), OptionAnalyticsChartType.Gamma),
                new ComboItem(loc.key("THETA"), OptionAnalyticsChartType.Theta),
                new ComboItem(loc.key("VEGA"), OptionAnalyticsChartType.Vega),
                new ComboItem(loc.key("RHO"), OptionAnalyticsChartType.Rho)
            };
        }

        public static List<ComboItem> GetLocalizedStrikeFilters()
        {
            // These labels are plain strings, not loc keys. Each value is a strike count, and All
            // strikes uses int.MaxValue so any count limit compared against it keeps every strike.
            return new List<ComboItem>
            {
                new ComboItem("4 strikes", 4),
                new ComboItem("8 strikes", 8),
                new ComboItem("12 strikes", 12),
                new ComboItem("16 strikes", 16),
                new ComboItem("32 strikes", 32),
                new ComboItem("64 strikes", 64),
                new ComboItem("128 strikes", 128),
                new ComboItem("All strikes", int.MaxValue)
            };
        }

        /// <summary>
        /// A zero quantity counts as Buy; only a strictly negative quantity gives Sell.
        /// </summary>
        internal static Side GetSideByQuantity(double quantity) => quantity >= 0 ? Side.Buy : Side.Sell;

        internal static List<ComboItem> GetLocalizedWhatIfLinesTypes()
        {
            // Unlike the other lists, these values are cast to int rather than stored as the enum.
            return new List<ComboItem>
            {
                new ComboItem(loc.key("Volatility change"), (int)WhatIfType.Volatility),
                new ComboItem(loc.key("Time change"), (int)WhatIfType.Time)
            };
        }

        /// <summary>
        /// The '#' plus the expiry's tick count goes first, so an ordinal sort of group names
        /// orders groups by date before name; the readable part follows after a space.
        /// </summary>
        internal static string GetSortedSerieGroupName(string name, DateTime serieDate) => $"#{serieDate.Ticks} {name} {GetSerieGroupName(serieDate)}";

        internal static string GetSerieGroupName(DateTime serieDate)
        {
            // Expired or current-moment series show 0 days instead of a negative count.
            var daysRemaining = (serieDate > Core.Instance.TimeUtils.DateTimeUtcNow) ? OptionMath.CalculateDaysToExpire(serieDate) : 0;
            return $"{serieDate.ToString("d MMM yyyy")} ({daysRemaining} days)";
        }

        internal static string SerieGroupNameFormat(string groupName)
        {
            // The number of characters skipped after '#' comes from the current time's tick count,
            // so the prefix is assumed to have that many digits; names without '#' come back
            // unchanged.
            var sortingChar = groupName.IndexOf("#");
            if (sortingChar != -1)
                return groupName.Substring(sortingChar + DateTime.Now.Ticks.ToString().Length + 1);

            return groupName;
        }

        /// <summary>
        /// Picks a decimal count from the value's magnitude, e.g. with precisionIncr 2: 0.0123 has
        /// (int)Log10 = -1, giving 1+2 = 3; 12.5 has fraction 0.5, whose (int)Log10 is 0, giving
        /// 0+2 = 2; 12 has no fraction and gives 0; 5.5 has (int)Log10 = 0 and gives 2. The result
        /// is then raised to minPrecision unless that is -1. Zero and NaN give 0.
        /// </summary>
        internal static int GetValuePrecision(double value, int precisionIncr, int minPrecision = -1)
        {
            if (value == 0 || double.IsNaN(value))
                return 0;

            value = Math.Abs(value);

            int pr = (int)Math.Log10(value);

            if (pr > 0)
            {
                var value_decimals = value % (int)value;
                if (value_decimals != 0)
                    pr = Math.Abs((int)Math.Log10(value_decimals)) + precisionIncr;
                else
                    pr = 0;
            }
            else
                pr = Math.Abs(pr) + precisionIncr;

            if (minPrecision == -1 || minPrecision < pr)
                return pr;
            else
                return minPrecision;
        }

        /// <summary>
        /// With minimum 5, small greeks get extra digits: 0.0123 would give 3 but shows 5 decimals.
        /// </summary>
        internal static string FormatGreek(double value) => value.Format(GetValuePrecision(value, 2, 5));
        /// <summary>
        /// Returns the first quote that is neither NaN nor default in the order bid, ask, last,
        /// previous close, and 0 for a null symbol or when none is set.
        /// </summary>
        internal static double GetATMPrice(Symbol symbol)
        {
            if (symbol == null)
                return 0;

            if (!symbol.Bid.IsNanOrDefault())
                return symbol.Bid;
            if (!symbol.Ask.IsNanOrDefault())
                return symbol.Ask;
            if (!symbol.Last.IsNanOrDefault())
                return symbol.Last;
            if (!symbol.PrevClose.IsNanOrDefault())
                return symbol.PrevClose;

            return 0;
        }

        /// <summary>
        /// Resolves the spot symbol from the "spotSymbolId" additional-info item on the same
        /// connection; returns null when there is no additional info, no such item, or a value that
        /// is not a string.
        /// </summary>
        internal static Symbol GetSpot(Symbol symbol)
        {
            if (symbol.AdditionalInfo != null && symbol.AdditionalInfo.TryGetItem("spotSymbolId", out AdditionalInfoItem item))
                if (item.Value is string id)
                    return Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = id }, symbol.ConnectionId, NonFixedListDownload.DontDownload);

            return null;
        }
    }
}
