namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder StaticLocalizer (its texts are absent): each member is a marker made from its name.</summary>
    internal static class StaticLocalizer
    {
        public const string BuyName = "{StaticLocalizer.BuyName}";
        public const string BuyOEPluginName = "{StaticLocalizer.BuyOEPluginName}";
        public const string SellName = "{StaticLocalizer.SellName}";
        public const string SideName = "{StaticLocalizer.SideName}";
        public const string UnknownHotkeyTypeName = "{StaticLocalizer.UnknownHotkeyTypeName}";
    }
}
