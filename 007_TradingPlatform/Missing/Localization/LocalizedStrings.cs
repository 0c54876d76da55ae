// Chart centre: stand-in for the hidden string holder LocalizedStrings the imbalance info box reads (setting
// names, texts, its localization context, its font family; the texts are absent): each member returns a marker made
// from its own name; no text is guessed.
namespace Localization
{
    internal static class LocalizedStrings
    {
        public static string BarsCountName() => "{LocalizedStrings.BarsCountName}";
        public static string BarsCountText() => "{LocalizedStrings.BarsCountText}";
        public static string ClusterDeltaName() => "{LocalizedStrings.ClusterDeltaName}";
        public static string ClusterDeltaText() => "{LocalizedStrings.ClusterDeltaText}";
        public static string ClusterVolumeName() => "{LocalizedStrings.ClusterVolumeName}";
        public static string ClusterVolumeText() => "{LocalizedStrings.ClusterVolumeText}";
        public static string DefaultColorName() => "{LocalizedStrings.DefaultColorName}";
        public static string DefaultColorText() => "{LocalizedStrings.DefaultColorText}";
        public static string DefaultFontFamily() => "{LocalizedStrings.DefaultFontFamily}";
        public static string DeltaChangeName() => "{LocalizedStrings.DeltaChangeName}";
        public static string DeltaChangeText() => "{LocalizedStrings.DeltaChangeText}";
        public static string DeltaDivergenceFilterName() => "{LocalizedStrings.DeltaDivergenceFilterName}";
        public static string DeltaDivergenceFilterSelectText() => "{LocalizedStrings.DeltaDivergenceFilterSelectText}";
        public static string DeltaDivergenceFilterText() => "{LocalizedStrings.DeltaDivergenceFilterText}";
        public static string DeltaDivergenceName() => "{LocalizedStrings.DeltaDivergenceName}";
        public static string DeltaDivergenceText() => "{LocalizedStrings.DeltaDivergenceText}";
        public static string EnabledName() => "{LocalizedStrings.EnabledName}";
        public static string EnabledText() => "{LocalizedStrings.EnabledText}";
        public static string FontName() => "{LocalizedStrings.FontName}";
        public static string HighLowRatioName() => "{LocalizedStrings.HighLowRatioName}";
        public static string HighLowRatioText() => "{LocalizedStrings.HighLowRatioText}";
        public static string LocalizationContext() => "{LocalizedStrings.LocalizationContext}";
        public static string NegativeText() => "{LocalizedStrings.NegativeText}";
        public static string PositiveText() => "{LocalizedStrings.PositiveText}";
        public static string ShowLabelsName() => "{LocalizedStrings.ShowLabelsName}";
        public static string ShowLabelsText() => "{LocalizedStrings.ShowLabelsText}";
        public static string UseScalingFontName() => "{LocalizedStrings.UseScalingFontName}";
        public static string UseScalingFontText() => "{LocalizedStrings.UseScalingFontText}";
    }
}
