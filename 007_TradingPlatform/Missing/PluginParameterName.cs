// Chart centre: stand-in for the hidden string holder PluginParameterName the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class PluginParameterName
{
    public const string PositionSlTp = "{PluginParameterName.PositionSlTp}";
    public const string SenderOrderIdent = "{PluginParameterName.SenderOrderIdent}";
    // the key the screens it opens read their position or order under (046: ClosePositionScreen…, "PARAMETER")
    public const string SenderPositions = "PARAMETER";
    public const string SenderPositionsFunc = "{PluginParameterName.SenderPositionsFunc}";
}
