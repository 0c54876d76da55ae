// Chart centre: stand-in for the hidden string holder ConstantsLoader the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class ConstantsLoader
{
    public const string DefaultFontName_SegoeUI = "{ConstantsLoader.DefaultFontName_SegoeUI}";
    public const string DefaultString_Background = "{ConstantsLoader.DefaultString_Background}";
    public const string DefaultString_Color = "{ConstantsLoader.DefaultString_Color}";
    public const string DefaultString_Neutral_VAH = "{ConstantsLoader.DefaultString_Neutral_VAH}";
    public const string DefaultString_Neutral_VAL = "{ConstantsLoader.DefaultString_Neutral_VAL}";
    public const string DefaultString_POC = "{ConstantsLoader.DefaultString_POC}";
}
