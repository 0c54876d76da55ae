namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    /// <summary>Stand-in for the string holder Glyphs (its texts are absent): each member is a marker made from its name.</summary>
    internal static partial class Glyphs
    {
        public const string Chevron = "{Glyphs.Chevron}";
    }
}
