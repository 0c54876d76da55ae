// Chart centre: stand-in for the hidden string holder SettingName the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static partial class SettingName
{
    public const string FONT = "{SettingName.FONT}";
    public const string FONT_COLOR = "{SettingName.FONT_COLOR}";
    public const string LINES = "{SettingName.LINES}";
}
