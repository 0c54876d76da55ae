/*
 * Stores the history aggregation and date range that an aggregation hotkey applies, and
 * round-trips both through XML. ToXElement writes an Aggregation element holding Name and
 * Settings, plus a Range element wrapping one period. FromXElement reads them back and resolves
 * the name against the aggregations registered in Core.Instance. The hotkey reports errors until
 * an aggregation is set.
 */
using System.Linq;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection
{
    public sealed class ApplyAggregationCustomHotkeyInformation : CustomHotkeyInformation
    {
        private HistoryAggregation aggregation;
        private DateTimeRange range;

        public HistoryAggregation Aggregation
        {
            get => this.aggregation;
            set => this.aggregation = value;
        }
        public DateTimeRange Range
        {
            get => this.range;
            set => this.range = value;
        }
        public override bool HasSettings => false;
        public override bool HasErrors => this.Aggregation is null;

        public ApplyAggregationCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id)
            : base(key, modifiers, CustomHotkeysType.ApplyAggregation, name, id)
        {
        }

        public ApplyAggregationCustomHotkeyInformation(HistoryAggregation aggregation, NativeKey key, NativeModifierKeys modifiers, string name, string id)
            :this(key, modifiers, name, id)
        {
            this.Aggregation = aggregation;
            // Range starts as the aggregation's default range, so a new hotkey has a range before
            // one is chosen.
            this.Range = new DateTimeRange(aggregation.DefaultRange);
        }

        public override XElement ToXElement()
        {
            var element = base.ToXElement();

            // Each part is written only when it is set, so a hotkey without an aggregation saves
            // only the base element and possibly a Range.
            if (this.Aggregation is not null)
            {
                var aggregationElement = new XElement("Aggregation");
                aggregationElement.Add(new XElement("Name", this.Aggregation.Name));

                var settingsElement = new XElement("Settings");
                foreach (var setting in this.Aggregation.Settings)
                {
                    settingsElement.Add(setting.ToXElement());
                }

                aggregationElement.Add(settingsElement);
                element.Add(aggregationElement);
            }

            if (this.Range is not null)
            {
                // Only the range's Period is saved; FromXElement rebuilds the range with new
                // DateTimeRange(period).
                element.Add(new XElement("Range", this.Range.Period.ToXElement()));
            }

            return element;
        }

        public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            base.FromXElement(element, deserializationInfo);

            var aggregationElement = element.Element("Aggregation");
            if (aggregationElement is not null)
            {
                var aggregationName = string.Empty;
                var aggregationNameElement = aggregationElement.Element("Name");
                // Whenever an Aggregation element is present, its Name child must exist, and so
                // must the Settings child read below.
                aggregationName = aggregationNameElement.Value;

                // Settings are loaded onto the result of Clone, not onto the registered
                // aggregation itself.
                if (Core.Instance.HistoryAggregations.All
                        .FirstOrDefault(x => x.Name == aggregationName)?.Clone() is not HistoryAggregation aggregation)
                {
                    // An unknown name returns at once. Aggregation keeps its current value, and
                    // the Range element is not read.
                    return;
                }

                var settingsElement = aggregationElement.Element("Settings");
                aggregation.Settings = FromXElementToSettingItems(settingsElement.Elements(), deserializationInfo);

                this.Aggregation = aggregation;
            }

            var periodContainer = element.Element("Range")?.Elements();
            if (periodContainer is not null)
            {
                // Only the first child is read, which matches the single period that ToXElement
                // writes. Without a Range element, the current Range is kept.
                var periodElement = periodContainer.FirstOrDefault();
                if (periodElement is not null)
                {
                    var period = new TradingPlatform.BusinessLayer.Period();
                    period.FromXElement(periodElement, deserializationInfo);
                    this.Range = new DateTimeRange(period);
                }
            }
        }
    }
}
