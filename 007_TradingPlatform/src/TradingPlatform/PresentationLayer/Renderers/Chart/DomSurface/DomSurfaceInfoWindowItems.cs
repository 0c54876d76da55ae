/*
 * Defines the info window rows for the DOM surface chart. Each row reads the DomSurfaceInfoItem
 * attached to InfoWindowData and formats one value. The rows cover the hovered time, the hovered
 * price and size, and a numbered price and size for each history entry. Whenever the item, or the
 * value a row needs, is absent, the row returns the base class's formatted value instead.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using InfoWindowCore;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    internal class DomSurface_TimeTitle_InfoWindowItem : InfoWindowItem, 난.RangesWithHeaderItem
    {
        public DomSurface_TimeTitle_InfoWindowItem(Chart chart) : base(chart)
        {
        }

        protected override string ShortName => loc.key("Time");

        protected override string LongName => loc.key("Hovered Time");

        public int HeaderSortIndex => 0;

        public bool DrawLabel => true;

        protected override string GetFormattedValue(InfoWindowData data)
        {
            var domItem = data.DomSurfaceInfoItem;

            // HoverWindowXValue is taken as DateTime ticks in UTC, and zero or negative ticks are
            // not converted.
            if (domItem == null || domItem.HoverWindowXValue <= 0)
                return base.GetFormattedValue(data);

            // The UTC instant is moved into the chart's current time zone and then printed with a
            // two-digit year and milliseconds.
            var time = Core.Instance.TimeUtils.ConvertFromUTCToTimeZone(
                new DateTime(domItem.HoverWindowXValue, DateTimeKind.Utc), chart.CurrentTimeZone);

            // A converted year of 1 or lower is shown as a dash instead of a date.
            return time.Year <= 1
                ? "-"
                : time.ToString("yy.MM.dd HH:mm:ss.fff");
        }
    }

    internal class DomSurface_HoverOrder_InfoWindowItem : InfoWindowItem
    {
        public DomSurface_HoverOrder_InfoWindowItem(Chart chart) : base(chart)
        {
        }

        protected override string ShortName => loc.key("Order");

        protected override string LongName => loc.key("Hovered Order");

        protected override string GetFormattedValue(InfoWindowData data)
        {
            var domItem = data.DomSurfaceInfoItem;

            if (domItem == null)
                return base.GetFormattedValue(data);

            // The hovered Y value is snapped to the symbol's tick size before it is formatted with
            // the chart model.
            var price = this.Symbol.RoundPriceToTickSize(domItem.HoverWindowYValue);
            return Symbol.FormatPrice(price, chart.Model);
        }
    }

    internal class DomSurface_HoverOrderSize_InfoWindowItem : InfoWindowItem
    {
        public DomSurface_HoverOrderSize_InfoWindowItem(Chart chart) : base(chart)
        {
        }

        protected override string ShortName => loc.key("Size");

        protected override string LongName => loc.key("Order's Size");

        protected override string GetFormattedValue(InfoWindowData data)
        {
            var domItem = data.DomSurfaceInfoItem;

            // The property pattern passes only when the item exists and HoveredSize has a value.
            if (domItem is not { HoveredSize: not null })
                return base.GetFormattedValue(data);

            // The quantity is shown in lots when the application requires it for this symbol type.
            return chart.FormattedValueProvider.FormatQuantity(domItem.HoveredSize.Value, Symbol, Plugins.Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType));
        }
    }

    internal class DomSurface_HistoryOrderPrice_InfoWindowItem : InfoWindowItem
    {
        /// <summary>
        /// Zero-based index into HistoryItems. The labels show it plus one, so index 0 gets the
        /// suffix 1.
        /// </summary>
        private readonly int _itemNumber;
        public DomSurface_HistoryOrderPrice_InfoWindowItem(Chart chart, int itemNumber) : base(chart)
        {
            _itemNumber = itemNumber;
        }

        protected override string ShortName => $"{loc.key("Trade")}{_itemNumber + 1}";

        protected override string LongName => $"{loc.key("History Item")} {_itemNumber + 1}";

        protected override string GetFormattedValue(InfoWindowData data)
        {
            var domItem = data.DomSurfaceInfoItem;

            // A length below _itemNumber + 1 means the index is out of range. For example, with
            // three history items the row for index 3 falls back to the base value.
            if (domItem?.HistoryItems == null || domItem.HistoryItems.Length < _itemNumber + 1)
                return base.GetFormattedValue(data);

            var historyItem = domItem.HistoryItems[_itemNumber];
            return Symbol.FormatPrice(historyItem.Last);
        }
    }

    internal class DomSurface_HistoryOrderSize_InfoWindowItem : InfoWindowItem
    {
        private readonly int _itemNumber;
        public DomSurface_HistoryOrderSize_InfoWindowItem(Chart chart, int itemNumber) : base(chart)
        {
            _itemNumber = itemNumber;
        }

        protected override string ShortName => $"{loc.key("Size")}{_itemNumber + 1}";

        protected override string LongName => $"{loc.key("Size History Item")} {_itemNumber + 1}";

        protected override string GetFormattedValue(InfoWindowData data)
        {
            var domItem = data.DomSurfaceInfoItem;

            // This is the same range check as the price row, so a price row and a size row with
            // the same index are filled or empty together.
            if (domItem?.HistoryItems == null || domItem.HistoryItems.Length < _itemNumber + 1)
                return base.GetFormattedValue(data);

            var historyItem = domItem.HistoryItems[_itemNumber];

            return chart.FormattedValueProvider.FormatQuantity(historyItem.LastSize, Symbol, Plugins.Application.Instance.NeedDisplayQuantityInLots(Symbol.SymbolType));
        }
    }
}
