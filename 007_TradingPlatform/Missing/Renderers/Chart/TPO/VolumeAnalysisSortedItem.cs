using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using VolumeProfileInternals;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    /// <summary>
    /// A TPO profile's volume levels sorted by price with the point of control and the value area (the profile
    /// renderer's <see cref="FilteredResult"/> under the TPO chart's names).
    /// </summary>
    internal class VolumeAnalysisSortedItem
    {
        private readonly FilteredResult result;

        private VolumeAnalysisSortedItem(FilteredResult result) => this.result = result;

        public List<FilteredItem> DataItems => this.result.DataItems;

        public int MaxItemIndex => this.result.MaxItemIndex;

        /// <summary>The levels between <paramref name="minPrice"/> and <paramref name="maxPrice"/> (MaxValue/MinValue: all).</summary>
        public static VolumeAnalysisSortedItem Create(VolumeAnalysisData data, VolumeAnalysisField field, bool useAbsoluteExtremes, double maxPrice, double minPrice, bool includeEmptyLevels, double tickSize)
            => new(FilteredResult.Create(data, field, useAbsoluteExtremes, minPrice, maxPrice, includeEmptyLevels, tickSize));

        /// <summary>Create under the name src/_ gives it (VolumeAnalysisSortedItem.낿).</summary>
        internal static VolumeAnalysisSortedItem 낿(VolumeAnalysisData data, VolumeAnalysisField field, bool useAbsoluteExtremes, double maxPrice, double minPrice, bool includeEmptyLevels, double tickSize)
            => Create(data, field, useAbsoluteExtremes, maxPrice, minPrice, includeEmptyLevels, tickSize);

        /// <summary>The levels held (no empty ones), as the DOM's volume-analysis column asks.</summary>
        internal static VolumeAnalysisSortedItem 낿(VolumeAnalysisData data, VolumeAnalysisField field, bool useAbsoluteExtremes, double maxPrice, double minPrice)
            => Create(data, field, useAbsoluteExtremes, maxPrice, minPrice, false, double.NaN);

        /// <summary>The value area's bottom and top level indices (the DOM's volume-analysis column).</summary>
        internal 난.난낵 낿(double percent)
        {
            var range = this.result.GetValueInPercent(percent);
            return new 난.난낵(range.BottomPriceIndex, range.TopPriceIndex);
        }

        /// <summary>The value area holding the share of the total (0.7 or 70: seventy per cent).</summary>
        public VolumeAreaItem GetVolumeAreaItem(double percent)
        {
            var range = this.result.GetValueInPercent(percent);
            return new VolumeAreaItem { TopPriceIndex = range.TopPriceIndex, BottomPriceIndex = range.BottomPriceIndex };
        }

        public struct VolumeAreaItem
        {
            public int TopPriceIndex;
            public int BottomPriceIndex;
        }
    }
}
