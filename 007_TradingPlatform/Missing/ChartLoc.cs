// Chart centre: stand-in for the hidden string holder ChartLoc the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class ChartLoc
{
    public const string FillColor = "{ChartLoc.FillColor}";
    public const string FirstColorText = "{ChartLoc.FirstColorText}";
    public const string MultiFillableMode = "{ChartLoc.MultiFillableMode}";
    public const string ParametersText = "{ChartLoc.ParametersText}";
    public const string SecondColorText = "{ChartLoc.SecondColorText}";
}
