// Chart centre: stand-in for the hidden string holder LocalizableToolSettings the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class LocalizableToolSettings
{
    public static class Constants
    {
        public const string BgPairColor1 = "{LocalizableToolSettings.Constants.BgPairColor1}";
        public const string BgPairColor2 = "{LocalizableToolSettings.Constants.BgPairColor2}";
        public const string BottomCenter = "{LocalizableToolSettings.Constants.BottomCenter}";
        public const string BottomLeft = "{LocalizableToolSettings.Constants.BottomLeft}";
        public const string BottomRight = "{LocalizableToolSettings.Constants.BottomRight}";
        public const string Center = "{LocalizableToolSettings.Constants.Center}";
        public const string Colors = "{LocalizableToolSettings.Constants.Colors}";
        public const string CustomText = "{LocalizableToolSettings.Constants.CustomText}";
        public const string DataFormat = "{LocalizableToolSettings.Constants.DataFormat}";
        public const string Font = "{LocalizableToolSettings.Constants.Font}";
        public const string FontProperties = "{LocalizableToolSettings.Constants.FontProperties}";
        public const string FontShow = "{LocalizableToolSettings.Constants.FontShow}";
        public const string Horizontal = "{LocalizableToolSettings.Constants.Horizontal}";
        public const string Label = "{LocalizableToolSettings.Constants.Label}";
        public const string LabelCustomText = "{LocalizableToolSettings.Constants.LabelCustomText}";
        public const string LabelPosition = "{LocalizableToolSettings.Constants.LabelPosition}";
        public const string LabelRotation = "{LocalizableToolSettings.Constants.LabelRotation}";
        public const string LabelValueFormat = "{LocalizableToolSettings.Constants.LabelValueFormat}";
        public const string Left = "{LocalizableToolSettings.Constants.Left}";
        public const string PairColor = "{LocalizableToolSettings.Constants.PairColor}";
        public const string Position = "{LocalizableToolSettings.Constants.Position}";
        public const string Right = "{LocalizableToolSettings.Constants.Right}";
        public const string Rotation = "{LocalizableToolSettings.Constants.Rotation}";
        public const string ShowLabel = "{LocalizableToolSettings.Constants.ShowLabel}";
        public const string TopCenter = "{LocalizableToolSettings.Constants.TopCenter}";
        public const string TopLeft = "{LocalizableToolSettings.Constants.TopLeft}";
        public const string TopRight = "{LocalizableToolSettings.Constants.TopRight}";
        public const string Value = "{LocalizableToolSettings.Constants.Value}";
        public const string Vertical = "{LocalizableToolSettings.Constants.Vertical}";
    }
}
