namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder HtmlTagCustomClasses (its texts are absent): each member is a marker made from its name.</summary>
    internal static class HtmlTagCustomClasses
    {
        public const string CHECKED = "{HtmlTagCustomClasses.CHECKED}";
        public const string DISABLED = "{HtmlTagCustomClasses.DISABLED}";
    }
}
