namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    /// <summary>Stand-in for the string holder Glyphs (group-panel tab glyphs): markers made from their names.</summary>
    internal static partial class Glyphs
    {
        public const string BurgerMenu = "{Glyphs.BurgerMenu}";
        public const string XClose = "{Glyphs.XClose}";
    }
}
