namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder StringConstants (its texts are absent): each member is a marker made from its name.</summary>
    internal static class StringConstants
    {
        public const string ROOT_ELEMENT = "{StringConstants.ROOT_ELEMENT}";
    }
}
