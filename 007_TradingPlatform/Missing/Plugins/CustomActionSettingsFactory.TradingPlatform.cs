namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder CustomActionSettingsFactory (its texts are absent): each member is a marker made from its name.</summary>
    internal static class CustomActionSettingsFactory
    {
        public const string type = "{CustomActionSettingsFactory.type}";
    }
}
