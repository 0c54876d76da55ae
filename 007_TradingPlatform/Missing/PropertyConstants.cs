// Chart centre: stand-in for the hidden string holder PropertyConstants the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class PropertyConstants
{
    public const string Value = "{PropertyConstants.Value}";
}
