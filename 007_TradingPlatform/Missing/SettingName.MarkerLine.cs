// Chart leftovers: the hidden setting-name holder's member the marker line reads (a marker).
internal static partial class SettingName
{
    public const string WIDTH_STYLE = "{SettingName.WIDTH_STYLE}";
}
