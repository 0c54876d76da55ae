// Chart centre: the volume-profile renderer's internals (namespace VolumeProfileInternals, imported by
// VolumeProfileRenderer), absent from the repository; written from the renderer's calls.
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace VolumeProfileInternals
{
    /// <summary>One price level of a profile kept by the filter: its price and its accumulated item.</summary>
    internal class FilteredItem
    {
        public double Price { get; set; }

        public VolumeAnalysisItem Item { get; set; }
    }

    /// <summary>The rows of a value area: indices into <see cref="FilteredResult.DataItems"/> (bottom ≤ top).</summary>
    internal struct ValueAreaRange
    {
        public int BottomPriceIndex;

        public int TopPriceIndex;
    }

    /// <summary>A profile's price levels inside a price window, ascending by price, with the extremes of one field.</summary>
    internal class FilteredResult
    {
        public List<FilteredItem> DataItems { get; } = new List<FilteredItem>();

        public VolumeAnalysisField Field { get; private set; }

        /// <summary>Largest and smallest value of the field over the levels (0 when there are none).</summary>
        public double MaxItem { get; private set; }

        public double MinItem { get; private set; }

        /// <summary>Index of the level holding <see cref="MaxItem"/> (the point of control).</summary>
        public int MaxItemIndex { get; private set; }

        public double HighestPrice { get; private set; }

        public double LowestPrice { get; private set; }

        /// <summary>Sum of the field over the levels.</summary>
        public double Total { get; private set; }

        /// <summary>
        /// The levels of <paramref name="data"/> between <paramref name="minPrice"/> and <paramref name="maxPrice"/>
        /// (NaN, non-positive or the unset double.MaxValue bounds: no bound, so the renderer's untouched MinPrice/MaxPrice
        /// take in every level); with <paramref name="includeEmptyLevels"/> the missing ticks between
        /// the lowest and highest level are added as empty levels.
        /// </summary>
        public static FilteredResult Create(VolumeAnalysisData data, VolumeAnalysisField field, bool useAbsoluteExtremes, double minPrice, double maxPrice, bool includeEmptyLevels, double tickSize)
        {
            var result = new FilteredResult { Field = field };
            if (data?.PriceLevels == null || data.PriceLevels.Count == 0)
                return result;

            bool hasMin = !double.IsNaN(minPrice) && minPrice > 0 && minPrice < double.MaxValue;
            bool hasMax = !double.IsNaN(maxPrice) && maxPrice > 0;
            foreach (var pair in data.PriceLevels.OrderBy(p => p.Key))
            {
                if (hasMin && pair.Key < minPrice || hasMax && pair.Key > maxPrice)
                    continue;
                if (includeEmptyLevels && tickSize > 0 && result.DataItems.Count > 0)
                {
                    double price = result.DataItems[^1].Price + tickSize;
                    while (price < pair.Key - tickSize / 2)
                    {
                        result.DataItems.Add(new FilteredItem { Price = price, Item = new VolumeAnalysisItem() });
                        price += tickSize;
                    }
                }
                result.DataItems.Add(new FilteredItem { Price = pair.Key, Item = pair.Value });
            }
            if (result.DataItems.Count == 0)
                return result;

            result.LowestPrice = result.DataItems[0].Price;
            result.HighestPrice = result.DataItems[^1].Price;
            result.MaxItem = double.MinValue;
            result.MinItem = double.MaxValue;
            for (int i = 0; i < result.DataItems.Count; i++)
            {
                double value = result.DataItems[i].Item.GetValue(field);
                double compared = useAbsoluteExtremes ? Math.Abs(value) : value;
                result.Total += value;
                if (compared > result.MaxItem)
                {
                    result.MaxItem = compared;
                    result.MaxItemIndex = i;
                }
                result.MinItem = Math.Min(result.MinItem, compared);
            }
            return result;
        }

        /// <summary>
        /// The value area: from the point of control outwards, the neighbour with the larger (absolute) value is taken
        /// until the area holds <paramref name="percent"/> % of the levels' total.
        /// </summary>
        public ValueAreaRange GetValueInPercent(double percent)
        {
            var range = new ValueAreaRange { BottomPriceIndex = MaxItemIndex, TopPriceIndex = MaxItemIndex };
            if (DataItems.Count == 0)
                return range;
            double total = DataItems.Sum(i => Math.Abs(i.Item.GetValue(Field)));
            double target = total * (percent > 1 ? percent / 100.0 : percent);
            double sum = Math.Abs(DataItems[MaxItemIndex].Item.GetValue(Field));
            while (sum < target && (range.BottomPriceIndex > 0 || range.TopPriceIndex < DataItems.Count - 1))
            {
                double below = range.BottomPriceIndex > 0 ? Math.Abs(DataItems[range.BottomPriceIndex - 1].Item.GetValue(Field)) : double.MinValue;
                double above = range.TopPriceIndex < DataItems.Count - 1 ? Math.Abs(DataItems[range.TopPriceIndex + 1].Item.GetValue(Field)) : double.MinValue;
                if (above >= below)
                {
                    range.TopPriceIndex++;
                    sum += above;
                }
                else
                {
                    range.BottomPriceIndex--;
                    sum += below;
                }
            }
            return range;
        }
    }
}
