// Chart centre: stand-in for the resource strings the chart reads for its keyboard trading label (their
// texts are absent): markers made from the names.
namespace TradingPlatform.PresentationLayer.Plugins
{
    public static partial class Resources
    {
        public static class Localization
        {
            public const string KeyboardTradingIsActive = "{Resources.Localization.KeyboardTradingIsActive}";
            public const string KeyboardTradingIsActiveGroup = "{Resources.Localization.KeyboardTradingIsActiveGroup}";
        }
    }
}
