namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    /// <summary>Stand-in for the string holder Glyph (its texts are absent): each member is a marker made from its name.</summary>
    internal static class Glyph
    {
        public const string TriangleBottom = "{Glyph.TriangleBottom}";
        public const string TriangleLeft = "{Glyph.TriangleLeft}";
        public const string TriangleRight = "{Glyph.TriangleRight}";
        public const string TriangleTop = "{Glyph.TriangleTop}";
    }
}
