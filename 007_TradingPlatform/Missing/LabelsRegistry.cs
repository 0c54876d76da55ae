// Chart centre: stand-in for the hidden string holder LabelsRegistry the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class LabelsRegistry
{
    public const string SmodifyOrCancelAll = "{LabelsRegistry.SmodifyOrCancelAll}";
    public const string SmodifySl = "{LabelsRegistry.SmodifySl}";
    public const string SmodifyTp = "{LabelsRegistry.SmodifyTp}";
    public const string SslTpCollapse = "{LabelsRegistry.SslTpCollapse}";
    public const string SslTpExpanded = "{LabelsRegistry.SslTpExpanded}";
}
