// Chart centre: the names of the profile content settings the custom profile tool looks up, absent from
// VolumeProfileContentSettings: they are the names the settings are created under (hidden holder: markers).
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    public partial class VolumeProfileContentSettings
    {
        /// <summary>The "highlight POC" switch.</summary>
        public const string HighlightPOCValueSettingName = StringsResources.HIGHTLIGHTMAXVALUE;

        /// <summary>The field the profile is calculated of (its POC is that field's maximum).</summary>
        public const string CalculationTypeSettingName = StringsResources.USER_DEFINED_DATA_TYPE;

        /// <summary>The visualization mode selector.</summary>
        public const string VisualizationModeSettingName = StringsResources.VISUALIZATION_MODE;
    }
}
