// Chart centre: stand-in for the hidden string holder LabelsResourceService the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class LabelsResourceService
{
    public const string BuySellRatio = "{LabelsResourceService.BuySellRatio}";
    public const string BuySellRatioLabels = "{LabelsResourceService.BuySellRatioLabels}";
    public const string Default = "{LabelsResourceService.Default}";
    public const string Delta = "{LabelsResourceService.Delta}";
    public const string DeltaPercent = "{LabelsResourceService.DeltaPercent}";
    public const string DeltaPercentLabels = "{LabelsResourceService.DeltaPercentLabels}";
    public const string HighlightPoc = "{LabelsResourceService.HighlightPoc}";
    public const string HighlightPocColon = "{LabelsResourceService.HighlightPocColon}";
    public const string HighlightVa = "{LabelsResourceService.HighlightVa}";
    public const string HighlightVaColon = "{LabelsResourceService.HighlightVaColon}";
    public const string HistogramSource = "{LabelsResourceService.HistogramSource}";
    public const string HistogramSourceColon = "{LabelsResourceService.HistogramSourceColon}";
    public const string HistogramWidth = "{LabelsResourceService.HistogramWidth}";
    public const string HistoryVolume = "{LabelsResourceService.HistoryVolume}";
    public const string HistoryVolumeCurrent = "{LabelsResourceService.HistoryVolumeCurrent}";
    public const string HistoryVolumeCustom = "{LabelsResourceService.HistoryVolumeCustom}";
    public const string LabelPosition = "{LabelsResourceService.LabelPosition}";
    public const string MaxValue = "{LabelsResourceService.MaxValue}";
    public const string OFILabels = "{LabelsResourceService.OFILabels}";
    public const string OrderFlowImbalance = "{LabelsResourceService.OrderFlowImbalance}";
    public const string POC = "{LabelsResourceService.POC}";
    public const string Percent = "{LabelsResourceService.Percent}";
    public const string ReferenceLine = "{LabelsResourceService.ReferenceLine}";
    public const string SessionTemplate = "{LabelsResourceService.SessionTemplate}";
    public const string ShowLabel = "{LabelsResourceService.ShowLabel}";
    public const string ShowPocIntersection = "{LabelsResourceService.ShowPocIntersection}";
    public const string ShowPocIntersectionColon = "{LabelsResourceService.ShowPocIntersectionColon}";
    public const string ShowVAIntersection = "{LabelsResourceService.ShowVAIntersection}";
    public const string ShowVAIntersectionColon = "{LabelsResourceService.ShowVAIntersectionColon}";
    public const string ShowValue = "{LabelsResourceService.ShowValue}";
    public const string TotalElectedTradesRatio = "{LabelsResourceService.TotalElectedTradesRatio}";
    public const string TotalElectedTradesRatioLabels = "{LabelsResourceService.TotalElectedTradesRatioLabels}";
    public const string TradesCountLabels = "{LabelsResourceService.TradesCountLabels}";
    public const string TradesCountProfile = "{LabelsResourceService.TradesCountProfile}";
    public const string VAH = "{LabelsResourceService.VAH}";
    public const string VAL = "{LabelsResourceService.VAL}";
    public const string ValueAlignment = "{LabelsResourceService.ValueAlignment}";
    public const string ValueArea = "{LabelsResourceService.ValueArea}";
    public const string Width = "{LabelsResourceService.Width}";
    public const string _15MinSessions = "{LabelsResourceService._15MinSessions}";
    public const string _1DaySessions = "{LabelsResourceService._1DaySessions}";
    public const string _1DaySessionsPrev = "{LabelsResourceService._1DaySessionsPrev}";
    public const string _1HourSessions = "{LabelsResourceService._1HourSessions}";
    public const string _1MonthSessions = "{LabelsResourceService._1MonthSessions}";
    public const string _1MonthSessionsPrev = "{LabelsResourceService._1MonthSessionsPrev}";
    public const string _1WeekSessions = "{LabelsResourceService._1WeekSessions}";
    public const string _1WeekSessionsPrev = "{LabelsResourceService._1WeekSessionsPrev}";
    public const string _30MinSessions = "{LabelsResourceService._30MinSessions}";
}
