// Chart centre: stand-in for the hidden string holder ChartLocalization the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class ChartLocalization
{
    public const string ChartWindow_HeightKoef = "{ChartLocalization.ChartWindow_HeightKoef}";
    public const string Collapsed = "{ChartLocalization.Collapsed}";
    public const string IndicatorContainerRestoringError = "{ChartLocalization.IndicatorContainerRestoringError}";
    public const string IndicatorsContainer = "{ChartLocalization.IndicatorsContainer}";
    public const string Overlay = "{ChartLocalization.Overlay}";
    public const string OverlaysContainer = "{ChartLocalization.OverlaysContainer}";
    public const string OverlaysContainerRestoringError = "{ChartLocalization.OverlaysContainerRestoringError}";
    public const string Plate = "{ChartLocalization.Plate}";
    public const string Plates = "{ChartLocalization.Plates}";
    public const string Window = "{ChartLocalization.Window}";
    public const string WindowsContainer = "{ChartLocalization.WindowsContainer}";
    public const string WindowsContainerRestoringError = "{ChartLocalization.WindowsContainerRestoringError}";
    public const string WindowsContainerSavingError = "{ChartLocalization.WindowsContainerSavingError}";
}
