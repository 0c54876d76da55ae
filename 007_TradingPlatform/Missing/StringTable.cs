// Chart centre: stand-in for the hidden string holder StringTable the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class StringTable
{
    public static string AbcPatternTitle(params object[] args) => "{StringTable.AbcPatternTitle}";
    public static string AlertHorizontalLineTitle(params object[] args) => "{StringTable.AlertHorizontalLineTitle}";
    public static string AlertVerticalLineTitle(params object[] args) => "{StringTable.AlertVerticalLineTitle}";
    public static string BaseSwitcherSettingName(params object[] args) => "{StringTable.BaseSwitcherSettingName}";
    public static string ContentSelectorSettingName(params object[] args) => "{StringTable.ContentSelectorSettingName}";
    public static string DefaultSessionText(params object[] args) => "{StringTable.DefaultSessionText}";
    public static string FirstPointLabel(params object[] args) => "{StringTable.FirstPointLabel}";
    public static string HiddenContentSettingName(params object[] args) => "{StringTable.HiddenContentSettingName}";
    public static string LabelFontName(params object[] args) => "{StringTable.LabelFontName}";
    public static string LegacyGroupSeparator(params object[] args) => "{StringTable.LegacyGroupSeparator}";
    public static string LocalizationContext(params object[] args) => "{StringTable.LocalizationContext}";
    public static string PocExtensionSettingName(params object[] args) => "{StringTable.PocExtensionSettingName}";
    public static string PocExtensionSettingText(params object[] args) => "{StringTable.PocExtensionSettingText}";
    public static string PocLabelText(params object[] args) => "{StringTable.PocLabelText}";
    public static string PocPointerSettingName(params object[] args) => "{StringTable.PocPointerSettingName}";
    public static string PocPointerSettingText(params object[] args) => "{StringTable.PocPointerSettingText}";
    public static string PocSettingName(params object[] args) => "{StringTable.PocSettingName}";
    public static string RatioFormat(params object[] args) => "{StringTable.RatioFormat}";
    public static string RatioSeparator(params object[] args) => "{StringTable.RatioSeparator}";
    public static string RatioSuffix(params object[] args) => "{StringTable.RatioSuffix}";
    public static string RelativeValueFormat(params object[] args) => "{StringTable.RelativeValueFormat}";
    public static string RelativeValueSuffix(params object[] args) => "{StringTable.RelativeValueSuffix}";
    public static string RendererIndexSeparator(params object[] args) => "{StringTable.RendererIndexSeparator}";
    public static string RendererNameKey(params object[] args) => "{StringTable.RendererNameKey}";
    public static string SecondHiddenContentSettingName(params object[] args) => "{StringTable.SecondHiddenContentSettingName}";
    public static string SecondPointLabel(params object[] args) => "{StringTable.SecondPointLabel}";
    public static string SelectedItemText(params object[] args) => "{StringTable.SelectedItemText}";
    public static string SessionTemplateSettingName(params object[] args) => "{StringTable.SessionTemplateSettingName}";
    public static string SessionTemplateSettingText(params object[] args) => "{StringTable.SessionTemplateSettingText}";
    public static string SettingsGroupPrefix(params object[] args) => "{StringTable.SettingsGroupPrefix}";
    public static string StepCoefficientSettingName(params object[] args) => "{StringTable.StepCoefficientSettingName}";
    public static string StepCoefficientSettingText(params object[] args) => "{StringTable.StepCoefficientSettingText}";
    public static string StepPeriodSettingName(params object[] args) => "{StringTable.StepPeriodSettingName}";
    public static string StepPeriodSettingText(params object[] args) => "{StringTable.StepPeriodSettingText}";
    public static string StepsLimitSettingName(params object[] args) => "{StringTable.StepsLimitSettingName}";
    public static string StepsLimitSettingText(params object[] args) => "{StringTable.StepsLimitSettingText}";
    public static string ThirdPointLabel(params object[] args) => "{StringTable.ThirdPointLabel}";
    public static string VahLabelText(params object[] args) => "{StringTable.VahLabelText}";
    public static string ValLabelText(params object[] args) => "{StringTable.ValLabelText}";
    public static string ValueAreaExtensionSettingName(params object[] args) => "{StringTable.ValueAreaExtensionSettingName}";
    public static string ValueAreaExtensionSettingText(params object[] args) => "{StringTable.ValueAreaExtensionSettingText}";
    public static string ValueAreaPointerSettingName(params object[] args) => "{StringTable.ValueAreaPointerSettingName}";
    public static string ValueAreaPointerSettingText(params object[] args) => "{StringTable.ValueAreaPointerSettingText}";
    public static string ValueAreaSettingName(params object[] args) => "{StringTable.ValueAreaSettingName}";
    public static string VisibilitySettingName(params object[] args) => "{StringTable.VisibilitySettingName}";
}
