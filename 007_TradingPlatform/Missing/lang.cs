// Chart centre: stand-in for the hidden string holder lang the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class lang
{
    public const string BackColor = "{lang.BackColor}";
    public const string BarDuration = "{lang.BarDuration}";
    public const string BarDurationShort = "{lang.BarDurationShort}";
    public const string Callback = "{lang.Callback}";
    public const string CellTextAlignment = "{lang.CellTextAlignment}";
    public const string Click = "{lang.Click}";
    public const string ColumnsSettings = "{lang.ColumnsSettings}";
    public const string DeltaChange = "{lang.DeltaChange}";
    public const string DeltaChangeShort = "{lang.DeltaChangeShort}";
    public const string EnableFilter = "{lang.EnableFilter}";
    public const string FirstColor = "{lang.FirstColor}";
    public const string Font = "{lang.Font}";
    public const string FontColor = "{lang.FontColor}";
    public const string HeadersColors = "{lang.HeadersColors}";
    public const string ItemDisplayOption = "{lang.ItemDisplayOption}";
    public const string Items = "{lang.Items}";
    public const string MainText = "{lang.MainText}";
    public const string MainTextTemplate = "{lang.MainTextTemplate}";
    public const string NegativeFactor = "{lang.NegativeFactor}";
    public const string OIChangeShort = "{lang.OIChangeShort}";
    public const string OpenInterestChange = "{lang.OpenInterestChange}";
    public const string PickVolumeProfileColorAlpha = "{lang.PickVolumeProfileColorAlpha}";
    public const string PickVolumeProfileColorTemplate = "{lang.PickVolumeProfileColorTemplate}";
    public const string PositiveFactor = "{lang.PositiveFactor}";
    public const string ReordeingColumns = "{lang.ReordeingColumns}";
    public const string SecondColor = "{lang.SecondColor}";
    public const string TextColor = "{lang.TextColor}";
    public const string TimeStatistics = "{lang.TimeStatistics}";
    public const string TotalColor = "{lang.TotalColor}";
    public const string UniversalVisualDataList = "{lang.UniversalVisualDataList}";
    public const string VPOC = "{lang.VPOC}";
    public const string VPOCPrice = "{lang.VPOCPrice}";
    public const string VVAH = "{lang.VVAH}";
    public const string VVAHPrice = "{lang.VVAHPrice}";
    public const string VVAL = "{lang.VVAL}";
    public const string VVALPrice = "{lang.VVALPrice}";
    public const string VisibleRows = "{lang.VisibleRows}";
    public const string VolumeHistoryAggregationUnavailable = "{lang.VolumeHistoryAggregationUnavailable}";
    public const string VolumeSec = "{lang.VolumeSec}";
    public const string VolumeSecShort = "{lang.VolumeSecShort}";
}
