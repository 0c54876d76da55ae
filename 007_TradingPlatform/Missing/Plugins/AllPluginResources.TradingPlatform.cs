namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder AllPluginResources (its texts are absent): each member is a marker made from its name.</summary>
    internal static class AllPluginResources
    {
        public const string ANARI_CUSTOM = "{AllPluginResources.ANARI_CUSTOM}";
        public const string ANARI_DARK = "{AllPluginResources.ANARI_DARK}";
        public const string ORDER_ERROR_ORDER_TYPE_NOT_SPECIFIED = "{AllPluginResources.ORDER_ERROR_ORDER_TYPE_NOT_SPECIFIED}";
        public const string ORDER_ERROR_VALIDATING_ORDER = "{AllPluginResources.ORDER_ERROR_VALIDATING_ORDER}";
    }
}
