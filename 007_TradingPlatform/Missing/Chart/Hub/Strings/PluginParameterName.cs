// Chart centre (h/charta): stand-in for the hidden string holder PluginParameterName the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class PluginParameterName
{
    public const string PositionSlTp = "{PluginParameterName.PositionSlTp}";
    public const string SenderOrderIdent = "{PluginParameterName.SenderOrderIdent}";
    public const string SenderPositions = "{PluginParameterName.SenderPositions}";
    public const string SenderPositionsFunc = "{PluginParameterName.SenderPositionsFunc}";
}
