// Chart centre: stand-in for the hidden string holder StringResources the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class StringResources
{
    public static string ApplyTemplateText(params object[] args) => "{StringResources.ApplyTemplateText}";
    public static string AvailabilityMenuKey(params object[] args) => "{StringResources.AvailabilityMenuKey}";
    public const string Background = "{StringResources.Background}";
    public const string BottomCenter = "{StringResources.BottomCenter}";
    public const string BottomLeft = "{StringResources.BottomLeft}";
    public const string BottomRight = "{StringResources.BottomRight}";
    public const string CustomLabel = "{StringResources.CustomLabel}";
    public const string CustomTextLabelAlignment = "{StringResources.CustomTextLabelAlignment}";
    public const string Degree = "{StringResources.Degree}";
    public static string DeleteTemplateText(params object[] args) => "{StringResources.DeleteTemplateText}";
    public const string FloatingLeft = "{StringResources.FloatingLeft}";
    public const string FloatingRight = "{StringResources.FloatingRight}";
    public const string FontAndBackground = "{StringResources.FontAndBackground}";
    public const string FontLabel = "{StringResources.FontLabel}";
    public const string Format = "{StringResources.Format}";
    public const string Label = "{StringResources.Label}";
    public const string Left = "{StringResources.Left}";
    public const string LeftRay = "{StringResources.LeftRay}";
    public static string LocalizationContext(params object[] args) => "{StringResources.LocalizationContext}";
    public const string MiddleCenter = "{StringResources.MiddleCenter}";
    public const string MiddleLeft = "{StringResources.MiddleLeft}";
    public const string MiddleRight = "{StringResources.MiddleRight}";
    public const string NO = "{StringResources.NO}";
    public const string Position = "{StringResources.Position}";
    public static string RenameTemplateText(params object[] args) => "{StringResources.RenameTemplateText}";
    public const string Right = "{StringResources.Right}";
    public const string RightRay = "{StringResources.RightRay}";
    public static string SaveAsTemplateText(params object[] args) => "{StringResources.SaveAsTemplateText}";
    public static string TemplatesMenuText(params object[] args) => "{StringResources.TemplatesMenuText}";
    public const string Text = "{StringResources.Text}";
    public const string TopCenter = "{StringResources.TopCenter}";
    public const string TopLeft = "{StringResources.TopLeft}";
    public const string TopRight = "{StringResources.TopRight}";
    public const string Visible = "{StringResources.Visible}";
    public static string VisibleSettingName(params object[] args) => "{StringResources.VisibleSettingName}";
}
