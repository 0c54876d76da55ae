namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Contains predefined shared properties names.
    /// </summary>
    public static class SharedPropertiesNames
    {
        /// <summary>
        /// Keys for ISharedProperties.GetSharedPropertyValue; a key must match the stored string
        /// exactly.
        /// </summary>
        public const string SYMBOL = "CurrentSymbol";
        /// <summary>
        /// Key for the current account, stored under "CurrentAccount".
        /// </summary>
        public const string ACCOUNT = "CurrentAccount";
    }
}
