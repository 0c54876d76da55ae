// Chart centre: what the bar statistic renderer asks of the profile and the table, under its names: a bar's
// profile (VolumeProfileData.Create) and its value area (the profile's value-area range, 난.난낵), the visible column's
// field and settings, its hidden texts (marker) and the bar duration's format.
global using FindMaximum = 난.난낵;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace 난
{
    /// <summary>A profile's value area: the indices of its bottom and top levels in the profile's levels.</summary>
    public readonly struct 난낵
    {
        public 난낵(int bottomPriceIndex, int topPriceIndex)
        {
            this.BottomPriceIndex = bottomPriceIndex;
            this.TopPriceIndex = topPriceIndex;
        }

        public int BottomPriceIndex { get; }

        public int TopPriceIndex { get; }
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    partial class VolumeProfileData
    {
        /// <summary>The bar's profile of the field between the prices (levels sorted by price).</summary>
        internal static VolumeProfileData Construct(VolumeAnalysisData data, VolumeAnalysisField field, bool totalOnly, double minPrice, double maxPrice) =>
            Create(data, field, true, minPrice, maxPrice);

        /// <summary>The value area holding the percent of the profile's total.</summary>
        internal 난.난낵 FindMaximum(double percent) => this.GetValueAreaRange(percent);
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class VisibleColumnNames
    {
        extension<TField>(VisibleColumn<TField> column)
        {
            /// <summary>The column's field.</summary>
            public TField MainText => column.Field;

            /// <summary>The column's settings.</summary>
            public ChartBarStatisticRendererColumnSettings Settings => column.Setting;
        }
    }

    /// <summary>Stand-in for the bar statistic's hidden texts (absent): a marker made from its name; the bar duration
    /// is shown in the invariant TimeSpan format.</summary>
    internal static class ChartBarStatisticRendererHelp
    {
        public const string CalculationOnProcessingText = "{ChartBarStatisticRendererHelp.CalculationOnProcessingText}";

        public static string BarDurationFormatStr() => "c";
    }
}
