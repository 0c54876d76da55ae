namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{
    /// <summary>Stand-in for the string holder Custom (its texts are absent): each member is a marker made from its name.</summary>
    internal static class Custom
    {
        public const string strategyNotConfigured = "{Custom.strategyNotConfigured}";
    }
}
