namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    /// <summary>Stand-in for the string holder Pictures (its texts are absent): each member is a marker made from its name.</summary>
    internal static class Pictures
    {
        public static class HtmlIdSuffixes
        {
            public const string Button = "{Pictures.HtmlIdSuffixes.Button}";
        }
    }
}
