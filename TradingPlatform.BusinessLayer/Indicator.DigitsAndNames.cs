namespace TradingPlatform.BusinessLayer
{
    public abstract partial class Indicator
    {
        /// <summary>The number of decimals the indicator's values are shown with on the chart's scale; -1 (the default)
        /// leaves it to the symbol.</summary>
        public int Digits { get; set; } = -1;
    }
}

namespace TradingPlatform.BusinessLayer
{
    public abstract partial class Indicator
    {
        // The names of the licence-gated indicators the chart checks before adding one, and the key of an indicator's
        // script in its saved settings. The texts are not in the repository (nor are these indicators): markers made
        // from the names, so no indicator here matches them.
        public const string InterpolatedMovingAverageName = "{Indicator.InterpolatedMovingAverageName}";
        public const string WaveTrendOscillatorName = "{Indicator.WaveTrendOscillatorName}";
        public const string SchaffTrendCycleTCIIName = "{Indicator.SchaffTrendCycleTCIIName}";
        public const string VolumeDeltaSegmentationIndicatorName_V2 = "{Indicator.VolumeDeltaSegmentationIndicatorName_V2}";
        public const string ScriptKeySettingName = "{Indicator.ScriptKeySettingName}";
    }
}
