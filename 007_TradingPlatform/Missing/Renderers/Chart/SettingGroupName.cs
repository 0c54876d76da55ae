// Chart centre: stand-in for the hidden string holder SettingGroupName (the setting groups' names of the comment tool); its texts are absent,
// so each member returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class SettingGroupName
    {
        public const string BEHAVIORS = "{SettingGroupName.BEHAVIORS}";
        public const string LINES = "{SettingGroupName.LINES}";
    }
}
