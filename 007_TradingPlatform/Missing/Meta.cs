// Chart centre: stand-in for the hidden string holder Meta the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class Meta
{
    public const string AlignmentSettingName = "{Meta.AlignmentSettingName}";
    public const string BackColorText = "{Meta.BackColorText}";
    public const string CustomLabelText = "{Meta.CustomLabelText}";
    public const string FontColorText = "{Meta.FontColorText}";
    public const string FontSettingName = "{Meta.FontSettingName}";
    public const string FontSettingNameText = "{Meta.FontSettingNameText}";
    public const string IsActiveSettingName = "{Meta.IsActiveSettingName}";
    public const string LabelAlignmentPositionText = "{Meta.LabelAlignmentPositionText}";
    public const string LabelAlignmentText = "{Meta.LabelAlignmentText}";
    public const string LabelColorsSettingNameText = "{Meta.LabelColorsSettingNameText}";
    public const string LabelCustomLabelSettingName = "{Meta.LabelCustomLabelSettingName}";
    public const string LabelDataFormatCustomLabelAndValueText = "{Meta.LabelDataFormatCustomLabelAndValueText}";
    public const string LabelDataFormatCustomLabelText = "{Meta.LabelDataFormatCustomLabelText}";
    public const string LabelDataFormatLabelAndValueText = "{Meta.LabelDataFormatLabelAndValueText}";
    public const string LabelDataFormatLabelText = "{Meta.LabelDataFormatLabelText}";
    public const string LabelDataFormatNoneText = "{Meta.LabelDataFormatNoneText}";
    public const string LabelDataFormatText = "{Meta.LabelDataFormatText}";
    public const string LabelDataFormatValueText = "{Meta.LabelDataFormatValueText}";
    public const string LabelLineOptions = "{Meta.LabelLineOptions}";
    public const string LabelLineOptionsName = "{Meta.LabelLineOptionsName}";
    public const string LabelOffsetText = "{Meta.LabelOffsetText}";
    public const string LabelUseCustomLabelSettingName = "{Meta.LabelUseCustomLabelSettingName}";
    public const string LabelVerticalPosition_Above = "{Meta.LabelVerticalPosition_Above}";
    public const string LabelVerticalPosition_Below = "{Meta.LabelVerticalPosition_Below}";
    public const string LabelVerticalPosition_Middle = "{Meta.LabelVerticalPosition_Middle}";
    public const string MarkerColorsSettingName = "{Meta.MarkerColorsSettingName}";
    public const string MarkerColorsSettingNameText = "{Meta.MarkerColorsSettingNameText}";
    public const string MarkerVisibilitySettingName = "{Meta.MarkerVisibilitySettingName}";
    public const string MarkerVisibilityText = "{Meta.MarkerVisibilityText}";
    public const string NativeAlignment_Far = "{Meta.NativeAlignment_Far}";
    public const string NativeAlignment_Near = "{Meta.NativeAlignment_Near}";
    public const string OffsetSettingName = "{Meta.OffsetSettingName}";
    public const string PairColorSettingName = "{Meta.PairColorSettingName}";
    public const string VAlignmentSettingName = "{Meta.VAlignmentSettingName}";
}
