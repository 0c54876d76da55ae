// Chart centre: stand-in for the hidden string holder DisplayType the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class DisplayType
{
    public const string Buy_Imbalance_Description = "{DisplayType.Buy_Imbalance_Description}";
    public const string Buy_Imbalance_Name = "{DisplayType.Buy_Imbalance_Name}";
    public const string CumDelta_Description = "{DisplayType.CumDelta_Description}";
    public const string CumDelta_Name = "{DisplayType.CumDelta_Name}";
    public const string DeltaAlert_Name = "{DisplayType.DeltaAlert_Name}";
    public const string DeltaDownSound_Name = "{DisplayType.DeltaDownSound_Name}";
    public const string DeltaStyle_Name = "{DisplayType.DeltaStyle_Name}";
    public const string DeltaUpSound_Name = "{DisplayType.DeltaUpSound_Name}";
    public const string Delta_Imbalance_Description = "{DisplayType.Delta_Imbalance_Description}";
    public const string Delta_Imbalance_Name = "{DisplayType.Delta_Imbalance_Name}";
    public const string DomPointer_Description = "{DisplayType.DomPointer_Description}";
    public const string DomPointer_Name = "{DisplayType.DomPointer_Name}";
    public const string DownColor_Name = "{DisplayType.DownColor_Name}";
    public const string HighlightColor_Name = "{DisplayType.HighlightColor_Name}";
    public const string Level2LevelsCount_Name = "{DisplayType.Level2LevelsCount_Name}";
    public const string PowerTradesColor_Name = "{DisplayType.PowerTradesColor_Name}";
    public const string PowerTradesViewMode_Name = "{DisplayType.PowerTradesViewMode_Name}";
    public const string Sell_Imbalance_Description = "{DisplayType.Sell_Imbalance_Description}";
    public const string Sell_Imbalance_Name = "{DisplayType.Sell_Imbalance_Name}";
}
