/*
 * Keeps one indicator type's shared configuration for a watchlist together with its per-symbol
 * calculation items. A template indicator, built from the description's IndicatorInfo, holds the
 * current inputs. The Settings setter applies a new period first, then the inputs to every cached
 * item, then to the template, and finally raises OnSettingsChanged. Setting TimeAggregation passes
 * the period to each cached item and raises OnTimeframeChanged only for items whose period was
 * different. Dispose and RemoveSymbol dispose items as they leave the cache.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace WatchlistPanel
{
    internal class IndicatorCacheItemsGroup : ICustomizable
    {
        public Indicator TemplateIndicator { get; private set; }

        public IndicatorDescription IndicatorDescription { get; private set; }

        private Period timeAggregation;

        public Period TimeAggregation
        {
            get => timeAggregation;
            set
            {
                timeAggregation = value;
                // Iterating a copy lets OnTimeframeChanged handlers add or remove cache entries
                // without breaking the loop.
                foreach (KeyValuePair<Symbol, IndicatorCalculationCacheItem> item in IndicatorCache.ToArray())
                {
                    bool isTimeframeChanged = !value.Equals(item.Value.TimeAggregation);
                    item.Value.TimeAggregation = value;
                    if (isTimeframeChanged)
                        this.OnTimeframeChanged?.Invoke(item.Value);
                }
            }
        }

        public event Action<IndicatorCalculationCacheItem> OnTimeframeChanged;
        public event Action OnSettingsChanged;

        public Dictionary<Symbol, IndicatorCalculationCacheItem> IndicatorCache { get; private set; }

        public IndicatorCacheItemsGroup(IndicatorDescription indicatorDescription)
        {
            // The cache must exist before TimeAggregation is set below, because the setter
            // iterates it; at that point the cache is empty, so no timeframe events fire.
            this.IndicatorCache = new Dictionary<Symbol, IndicatorCalculationCacheItem>();

            this.TemplateIndicator = Core.Instance.Indicators.CreateIndicator(indicatorDescription.IndicatorInfo);

            this.TimeAggregation = Period.MIN1;

            this.IndicatorDescription = indicatorDescription;
            this.IndicatorDescription.ShortName = TemplateIndicator.ShortName;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();

                Indicator indicator = this.TemplateIndicator;
                if (indicator != null)
                {
                    // Only template settings in the separator group keyed "InputParameters" are
                    // exposed; other indicator settings stay hidden.
                    var store = indicator.Settings.Where(i => i.SeparatorGroup != null && i.SeparatorGroup.Key.Equals("InputParameters"));
                    settings.AddRange(store);
                }

                settings.Add(new SettingItemPeriod("TimeAggregation", this.TimeAggregation)
                {
                    Text = loc._("Aggregation"),
                    SeparatorGroup = new SettingItemSeparatorGroup(LibraryStrings.General)
                });

                settings.ForEach(si => si.ValueChangingBehavior = SettingItemValueChangingBehavior.AcceptAfterDelay);
                return settings;
            }
            set
            {
                // Without a TimeAggregation item, the current period is kept.
                if (value.GetItemByName("TimeAggregation") is SettingItemPeriod aggregationSetting)
                    this.TimeAggregation = (Period)aggregationSetting.Value;

                foreach (var kvp in this.IndicatorCache)
                    kvp.Value.SetIndicatorSettings(value);

                this.TemplateIndicator.Settings = value;
                // The name is read again after the template takes the new settings, so the
                // description shows the name the template now reports.
                this.IndicatorDescription.ShortName = TemplateIndicator.ShortName;

                this.OnSettingsChanged?.Invoke();
            }
        }

        internal void Dispose()
        {
            this.TemplateIndicator?.Dispose();
            foreach (var indicator in IndicatorCache.Values)
                indicator.Dispose();

            IndicatorCache.Clear();
        }

        internal void RemoveSymbol(Symbol symbol)
        {
            // Unknown symbols are ignored; a known item is disposed before it leaves the cache.
            if (this.IndicatorCache.ContainsKey(symbol))
            {
                this.IndicatorCache[symbol].Dispose();
                this.IndicatorCache.Remove(symbol);
            }
        }
    }
}
