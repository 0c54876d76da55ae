// Chart centre: stand-in for the hidden string holder RendererSettingsNamesStorage the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class RendererSettingsNamesStorage
{
    public const string DelteColoumnColors = "{RendererSettingsNamesStorage.DelteColoumnColors}";
    public const string FontColor = "{RendererSettingsNamesStorage.FontColor}";
    public const string GridColor = "{RendererSettingsNamesStorage.GridColor}";
    public const string HeaderColors = "{RendererSettingsNamesStorage.HeaderColors}";
    public const string HeaderFont = "{RendererSettingsNamesStorage.HeaderFont}";
    public const string HoverLineColor = "{RendererSettingsNamesStorage.HoverLineColor}";
    public const string NeutralNegativeColoumnColor = "{RendererSettingsNamesStorage.NeutralNegativeColoumnColor}";
    public const string NeutralPositiveColoumnColor = "{RendererSettingsNamesStorage.NeutralPositiveColoumnColor}";
    public const string PositiveColoumnColor = "{RendererSettingsNamesStorage.PositiveColoumnColor}";
    public const string Visible = "{RendererSettingsNamesStorage.Visible}";
    public const string VisibleMode = "{RendererSettingsNamesStorage.VisibleMode}";
}
