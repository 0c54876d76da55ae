namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    /// <summary>Stand-in for the string holder Chars (its texts are absent): each member is a marker made from its name.</summary>
    internal static partial class Chars
    {
        public const string UbuntuMedium = "{Chars.UbuntuMedium}";
    }
}
