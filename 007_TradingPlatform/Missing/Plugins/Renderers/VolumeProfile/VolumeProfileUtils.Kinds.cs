// Chart centre: the volume-analysis helpers the profile, cluster and bar-statistic renderers call by these
// names, joined to the helpers VolumeProfileUtils holds (a value's text: GetSymbolVolumeDepth; a field's group:
// GetFieldType).
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    /// <summary>The kind of figure a field gives: volume, trades, delta, or none of them.</summary>
    public enum VolumeAnalysisDataType
    {
        None,
        Volume,
        Trades,
        Delta,
    }

    /// <summary>Which summary (and colouring) a field belongs to: volume, trades or delta.</summary>
    public enum TimeSummaryType
    {
        Volume,
        Trades,
        Delta,
    }

    /// <summary>Whether a field's values can be negative (delta) or not.</summary>
    public enum VolumeAnalysisValueKind
    {
        Unsigned,
        Signed,
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    public static partial class VolumeProfileUtils
    {
        /// <summary>The text of a field's value for the symbol (its quantity format, counts, percents).</summary>
        public static string FormatValue(double value, VolumeAnalysisField field, Symbol symbol, IFormattedValueProvider provider) =>
            GetSymbolVolumeDepth(value, field, symbol, provider);

        public static string GetStringValue(double value, VolumeAnalysisField field, Symbol symbol, IFormattedValueProvider provider) =>
            GetSymbolVolumeDepth(value, field, symbol, provider);

        /// <summary>The obfuscated name the ruler's metrics call the same formatting by (not a string accessor: it
        /// formats the summed value of a field for the symbol).</summary>
        public static string 낿(double value, VolumeAnalysisField field, Symbol symbol, IFormattedValueProvider provider) =>
            GetSymbolVolumeDepth(value, field, symbol, provider);

        public static VolumeAnalysisDataType GetDataType(VolumeAnalysisField field) => GetFieldType(field) switch
        {
            VolumeAnalysisFieldGroup.Volume => VolumeAnalysisDataType.Volume,
            VolumeAnalysisFieldGroup.Trades => VolumeAnalysisDataType.Trades,
            VolumeAnalysisFieldGroup.Delta => VolumeAnalysisDataType.Delta,
            _ => VolumeAnalysisDataType.None,
        };

        public static TimeSummaryType GetTimeSummaryType(VolumeAnalysisField field) => GetFieldType(field) switch
        {
            VolumeAnalysisFieldGroup.Trades => TimeSummaryType.Trades,
            VolumeAnalysisFieldGroup.Delta => TimeSummaryType.Delta,
            _ => TimeSummaryType.Volume,
        };

        public static VolumeAnalysisValueKind GetValueKind(VolumeAnalysisField field) =>
            GetFieldType(field) == VolumeAnalysisFieldGroup.Delta ? VolumeAnalysisValueKind.Signed : VolumeAnalysisValueKind.Unsigned;

        /// <summary>The bar statistic's colour a field takes: the total (signed, with its negative colour) for delta fields,
        /// the second colour for trade counts, the first for volumes and the rest.</summary>
        public static VolumeProfileSource GetVolumeProfileSource(VolumeAnalysisField field) => GetFieldType(field) switch
        {
            VolumeAnalysisFieldGroup.Delta => VolumeProfileSource.firstSecond,
            VolumeAnalysisFieldGroup.Trades => VolumeProfileSource.second,
            _ => VolumeProfileSource.first,
        };
    }
}
