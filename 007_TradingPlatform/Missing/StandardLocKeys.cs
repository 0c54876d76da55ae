// Chart centre: stand-in for the hidden string holder StandardLocKeys the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class StandardLocKeys
{
    public const string Add = "{StandardLocKeys.Add}";
    public const string AddTo = "{StandardLocKeys.AddTo}";
    public const string Analysis = "{StandardLocKeys.Analysis}";
    public const string Annotation = "{StandardLocKeys.Annotation}";
    public const string Apply = "{StandardLocKeys.Apply}";
    public const string Chart = "{StandardLocKeys.Chart}";
    public const string CrosshairSynchronization = "{StandardLocKeys.CrosshairSynchronization}";
    public const string Daily = "{StandardLocKeys.Daily}";
    public const string Drawings = "{StandardLocKeys.Drawings}";
    public const string Group = "{StandardLocKeys.Group}";
    public const string Indicators = "{StandardLocKeys.Indicators}";
    public const string Lines = "{StandardLocKeys.Lines}";
    public const string Overlays = "{StandardLocKeys.Overlays}";
    public const string Pitchforks = "{StandardLocKeys.Pitchforks}";
    public const string Range = "{StandardLocKeys.Range}";
    public const string RemoveAll = "{StandardLocKeys.RemoveAll}";
    public const string Rename = "{StandardLocKeys.Rename}";
    public const string Rollover = "{StandardLocKeys.Rollover}";
    public const string Ruler = "{StandardLocKeys.Ruler}";
    public const string Settings = "{StandardLocKeys.Settings}";
    public const string Shape = "{StandardLocKeys.Shape}";
    public const string View = "{StandardLocKeys.View}";
    public const string VisibilityToggle = "{StandardLocKeys.VisibilityToggle}";
}
