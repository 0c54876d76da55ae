namespace OptionAnalyticsPanel
{
    /// <summary>
    /// The application's icon-font glyphs the option desk draws (its "no data" picture). The icon font and its code
    /// points are not in the repository: each glyph is a marker made from its name.
    /// </summary>
    internal static class ApplicationTypefaces
    {
        internal static class SuperGlyphs
        {
            internal const string GlyphSelect = "{GlyphSelect}";
        }
    }
}
