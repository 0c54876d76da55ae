namespace TradingPlatform.PresentationLayer.Plugins;

public static partial class Resources
{
    /// <summary>Characters the tree draws with the icon font: the collapser arrows are the icon font's arrows
    /// (Glyphs.ARROW_DOWN/ARROW_UP); SpaceChar pads the description and count texts.</summary>
    public static class FontIcon
    {
        public const string Char_ArrowDown = Glyphs.ARROW_DOWN;
        public const string Char_ArrowUp = Glyphs.ARROW_UP;
        public const string SpaceChar = " ";
    }

    /// <summary>Stand-in for the absent holder of the tree's texts: markers made from the names.</summary>
    public static class CloudTexts
    {
        public const string Apply = "{CloudTexts.Apply}";
    }

    /// <summary>Stand-in for the absent holder of the tree's icon glyphs: markers made from the names.</summary>
    public static class CloudGlyphs
    {
        public const string CheckCircle = "{CloudGlyphs.CheckCircle}";
    }
}
