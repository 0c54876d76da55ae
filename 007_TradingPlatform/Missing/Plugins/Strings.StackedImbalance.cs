// Chart centre: the stacked-imbalance settings' names and texts in the hidden string holder Strings (its texts
// are absent): each member returns a marker made from its own name; no text is guessed.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Strings
    {
        public const string BackgroundColor = "{Strings.BackgroundColor}";
        public const string EnablePlugin = "{Strings.EnablePlugin}";
        public const string EnabledZones = "{Strings.EnabledZones}";
        public const string FilteredValue = "{Strings.FilteredValue}";
        public const string FilteredValueDesc = "{Strings.FilteredValueDesc}";
        public const string ImbalanceZonesCount = "{Strings.ImbalanceZonesCount}";
        public const string ImbalanceZonesCountDesc = "{Strings.ImbalanceZonesCountDesc}";
        public const string IntersectionType = "{Strings.IntersectionType}";
        public const string IntersectionTypeDesc = "{Strings.IntersectionTypeDesc}";
        public const string MaxZonesCount = "{Strings.MaxZonesCount}";
        public const string PluginSettings = "{Strings.PluginSettings}";
        public const string ShowStackedImbalanceZoneList = "{Strings.ShowStackedImbalanceZoneList}";
        public const string ShowZoneList = "{Strings.ShowZoneList}";
        public const string SkipZeroValues = "{Strings.SkipZeroValues}";
        public const string SkipZeroValuesDesc = "{Strings.SkipZeroValuesDesc}";
        public const string UnfinishedImbalanceTextPair = "{Strings.UnfinishedImbalanceTextPair}";
        public const string UnfinishedLevel = "{Strings.UnfinishedLevel}";
        public const string UnfinishedPair = "{Strings.UnfinishedPair}";
        public const string ZeroLevel = "{Strings.ZeroLevel}";
    }
}
