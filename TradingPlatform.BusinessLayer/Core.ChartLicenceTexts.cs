namespace TradingPlatform.BusinessLayer
{
    /// <summary>
    /// The names the TPO chart asks the core for: the licence rules of the TPO and volume-analysis charts,
    /// the texts shown while the licence refuses them, the saved vertical-scale bounds' setting names, the font the
    /// chart's notices use. Their texts are hidden: each is a marker made from its own name.
    /// </summary>
    public sealed partial class Core
    {
        public const string LicenceTypeTPO = "{Core.LicenceTypeTPO}";
        public const string LicenceTypeVolumeAnalysis = "{Core.LicenceTypeVolumeAnalysis}";
        public const string LicenceChartTypeNotAllowed = "{Core.LicenceChartTypeNotAllowed}";
        public const string LicenceChartTypeNotAllowedHint = "{Core.LicenceChartTypeNotAllowedHint}";
        public const string LicenceChartTypeNotAllowedToolHint = "{Core.LicenceChartTypeNotAllowedToolHint}";
        public const string MinYScaleValue = "{Core.MinYScaleValue}";
        public const string MaxYScaleValue = "{Core.MaxYScaleValue}";
        public const string LadderViewFontName = "{Core.LadderViewFontName}";
    }
}
