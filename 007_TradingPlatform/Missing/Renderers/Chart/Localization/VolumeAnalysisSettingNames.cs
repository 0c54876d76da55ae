// Chart centre: stand-in for the hidden string holder VolumeAnalysisSettingNames the volume-analysis set reads
// (setting names and texts; its texts are absent): each member returns a marker made from its own name; no text is guessed.
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Localization
{
    internal static class VolumeAnalysisSettingNames
    {
        public const string ClusterChartBaseText = "{VolumeAnalysisSettingNames.ClusterChartBaseText}";
        public const string ClusterChartVisible = "{VolumeAnalysisSettingNames.ClusterChartVisible}";
        public const string DeltaProfileText = "{VolumeAnalysisSettingNames.DeltaProfileText}";
        public const string GeneralTitle = "{VolumeAnalysisSettingNames.GeneralTitle}";
        public const string LeftProfileText = "{VolumeAnalysisSettingNames.LeftProfileText}";
        public const string LocalizationContext = "{VolumeAnalysisSettingNames.LocalizationContext}";
        public const string PublicSettingsTitle = "{VolumeAnalysisSettingNames.PublicSettingsTitle}";
        public const string RightProfileText = "{VolumeAnalysisSettingNames.RightProfileText}";
        public const string StepProfileName = "{VolumeAnalysisSettingNames.StepProfileName}";
        public const string TimeAndVolume = "{VolumeAnalysisSettingNames.TimeAndVolume}";
        public const string VWAPName = "{VolumeAnalysisSettingNames.VWAPName}";
        public const string VolumeAnalysisLoggerName = "{VolumeAnalysisSettingNames.VolumeAnalysisLoggerName}";
    }
}
