/*
 * Describes each price figure a quote board can show. Each is a shared static instance with an id,
 * a short and a full label, a QValueType and a mutable IsChecked flag. GetAllowedSymbolPrices
 * fixes the set and the display order. GetPriceInfoSettings turns the flags into boolean settings
 * keyed by Id, and SetPriceInfoSettings writes saved values back into the same shared instances.
 * Because IsChecked lives on the statics, a change made by SetPriceInfoSettings is seen by every
 * later caller, including code that reads defaults through GetAllowedSymbolPrices.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using static TradingPlatform.BusinessLayer.loc;

namespace QuoteBoardPanel.Models
{
    /// <summary>
    /// Stores a properties of Symbol price what can be rendered on Quote board panel.
    /// </summary>
    internal sealed class PriceInfo
    {
        public static readonly PriceInfo High = new PriceInfo("high", key("H"), key("High"), QValueType.High);

        public static readonly PriceInfo Low = new PriceInfo("low", key("L"), key("Low"), QValueType.Low);

        public static readonly PriceInfo Open = new PriceInfo("open", key("O"), key("Open"), QValueType.Open);

        public static readonly PriceInfo Close = new PriceInfo("close", key("C"), key("Close"), QValueType.Close);

        public static readonly PriceInfo Volume = new PriceInfo("volume", key("V"), key("Volume"), QValueType.Volume);

        public static readonly PriceInfo Ask = new PriceInfo("ask", key("A"), key("Ask"), QValueType.Ask);

        public static readonly PriceInfo Change = new PriceInfo("change", key("Ch"), key("Change, %"), QValueType.Change);

        public static readonly PriceInfo Bid = new PriceInfo("bid", key("B"), key("Bid"), QValueType.Bid);

        /// <summary>
        /// Low and Last both use key("L") as their short name, so Id, not ShortName, tells them
        /// apart.
        /// </summary>
        public static readonly PriceInfo Last = new PriceInfo("last", key("L"), key("Last"), QValueType.Last);

        public static readonly PriceInfo Ticks = new PriceInfo("ticks", key("Tk"), key("Ticks"), QValueType.Ticks);

        public static readonly PriceInfo DeltaHighLow = new PriceInfo("highLow", $"Δ {key("H")}-{key("L")}", $"Δ {key("High")}-{key("Low")}", QValueType.DeltaHighLow);

        public static readonly PriceInfo DeltaHighLowTicks = new PriceInfo("highLowTicks", $"Δ {key("H")}-{key("L")}, tk", $"Δ {key("High")}-{key("Low")}, ticks", QValueType.DeltaHighLowTicks);

        public static readonly PriceInfo DeltaHighLowPercent = new PriceInfo("highLowPercent", $"Δ {key("H")}-{key("L")}, %", $"Δ {key("High")}-{key("Low")}, %", QValueType.DeltaHighLowPercent);

        public static readonly PriceInfo HighLowRange = new PriceInfo("highLowRange", $"{key("H")}-{key("L")}", $"{key("High")}-{key("Low")} range", QValueType.HighLowRange);

        public static readonly PriceInfo QuoteAssetVolume = new PriceInfo("quoteAssetVolume", key("QV"), key("Quote Asset Volume"), QValueType.QuoteAssetVolume);

        public static readonly PriceInfo OpenInterest = new PriceInfo("openInterest", key("Oi"), key("Open interest"), QValueType.OpenInterest);

        public static readonly PriceInfo FundingRates = new PriceInfo("fundingRates", key("Fr"), key("Funding rates"), QValueType.FundingRates);

        public string Id { get; private set; }
        public string ShortName { get; private set; }
        public string FullName { get; private set; }
        public QValueType ValueType { get; private set; }
        /// <summary>
        /// Starts true for every instance; only SetPriceInfoSettings or direct assignment changes
        /// it.
        /// </summary>
        public bool IsChecked { get; set; }

        private PriceInfo(string id, string shortName, string fullName, QValueType valueType)
        {
            Id = id;
            ShortName = shortName;
            FullName = fullName;
            ValueType = valueType;
            IsChecked = true;
        }

        /// <summary>
        /// Builds a new list on each call, but its elements are the shared instances, so setting
        /// IsChecked through it changes them for all callers.
        /// </summary>
        internal static IList<PriceInfo> GetAllowedSymbolPrices()
        {
            return new List<PriceInfo>
            {
                Open,
                High,
                Low,
                Close,
                Volume,
                Change,
                Bid,
                Ask,
                Last,
                Ticks,
                DeltaHighLow,
                DeltaHighLowTicks,
                DeltaHighLowPercent,
                HighLowRange,
                QuoteAssetVolume,
                OpenInterest,
                FundingRates
            };
        }

        /// <summary>
        /// Returns 0 only for the same id and value type. A null argument, a non-PriceInfo argument
        /// or another id always gives 1.
        /// </summary>
        public int CompareTo(object obj)
        {
            var rb = obj as PriceInfo;

            if (rb == null)
                return 1;

            if (rb.Id != this.Id)
                return 1;

            return rb.ValueType.CompareTo(this.ValueType);
        }

        /// <summary>
        /// Throws InvalidOperationException when no listed price has the given type.
        /// </summary>
        internal static PriceInfo GetPriceInfoByValueType(QValueType type)
        {
            return GetAllowedSymbolPrices().First(p => p.ValueType == type);
        }

        /// <summary>
        /// Produces one boolean per listed price, in list order, named by Id and labelled with the
        /// localized full name. They are nested under the "PriceInfo" item in a "Display info"
        /// group, and SetPriceInfoSettings reads back these same names.
        /// </summary>
        internal static SettingItemBooleanLocalized GetPriceInfoSettings()
        {
            var list = new List<SettingItem>();
            foreach (var priceInfo in GetAllowedSymbolPrices())
                list.Add(new SettingItemBoolean(priceInfo.Id, priceInfo.IsChecked) { Text = loc._(priceInfo.FullName) });

            return new SettingItemBooleanLocalized("PriceInfo", list) { SeparatorGroup = new SettingItemSeparatorGroup(loc._("Display info")) };
        }

        internal static void SetPriceInfoSettings(SettingsHolder holder)
        {
            // Nothing changes if "PriceInfo" is absent or its value is not a List<SettingItem>. A
            // price whose Id is missing keeps its current flag, and a stored value that is not a
            // bool makes the cast throw InvalidCastException.
            if (holder.TryGetValue("PriceInfo", out var holderRv))
                if (holderRv.Value is List<SettingItem> list)
                {
                    var priceInfoHolder = new SettingsHolder(list);

                    foreach (var priceInfo in GetAllowedSymbolPrices())
                        if (priceInfoHolder.TryGetValue(priceInfo.Id, out var si))
                            priceInfo.IsChecked = (bool)si.Value;
                }
        }
    }
}
