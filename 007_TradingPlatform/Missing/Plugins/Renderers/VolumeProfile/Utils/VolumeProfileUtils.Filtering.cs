// Chart centre: which sides of zero a field's values take (the time histogram's alerts word a message by
// it): delta fields are signed, volumes and trade counts are not.
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    public enum FilteringSettingType
    {
        Positive,
        PositiveAndNegative,
    }

    public static partial class VolumeProfileUtils
    {
        public static FilteringSettingType IsPositive(BusinessLayer.VolumeAnalysisField field) =>
            GetFieldType(field) == VolumeAnalysisFieldGroup.Delta ? FilteringSettingType.PositiveAndNegative : FilteringSettingType.Positive;
    }
}
