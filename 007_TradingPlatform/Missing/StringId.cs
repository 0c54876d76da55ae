// Chart centre: stand-in for the hidden string holder StringId the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class StringId
{
    public const string AxisColor = "{StringId.AxisColor}";
    public const string BackColor = "{StringId.BackColor}";
    public const string DateFormat = "{StringId.DateFormat}";
    public const string DaySeparatorSettings = "{StringId.DaySeparatorSettings}";
    public const string EmpryString = "{StringId.EmpryString}";
    public const string Font = "{StringId.Font}";
    public const string GridLine = "{StringId.GridLine}";
    public const string GridLineOptions = "{StringId.GridLineOptions}";
    public const string HourSeparatorSettings = "{StringId.HourSeparatorSettings}";
    public const string Label = "{StringId.Label}";
    public const string LabelBackColor = "{StringId.LabelBackColor}";
    public const string LabelTextColor = "{StringId.LabelTextColor}";
    public const string Layout = "{StringId.Layout}";
    public const string MinuteSeparatorSettings = "{StringId.MinuteSeparatorSettings}";
    public const string MonthSeparatorSettings = "{StringId.MonthSeparatorSettings}";
    public const string Override = "{StringId.Override}";
    public const string SessionSeparatorSettings = "{StringId.SessionSeparatorSettings}";
    public const string SettingsAxisColor = "{StringId.SettingsAxisColor}";
    public const string SettingsBackColor = "{StringId.SettingsBackColor}";
    public const string SettingsDateFormatPattern = "{StringId.SettingsDateFormatPattern}";
    public const string SettingsFont = "{StringId.SettingsFont}";
    public const string SettingsGridLineOptions = "{StringId.SettingsGridLineOptions}";
    public const string SettingsLineOptions = "{StringId.SettingsLineOptions}";
    public const string SettingsShowLabel = "{StringId.SettingsShowLabel}";
    public const string SettingsShowTheDayOfWeek = "{StringId.SettingsShowTheDayOfWeek}";
    public const string SettingsTextColor = "{StringId.SettingsTextColor}";
    public const string SettingsVisibility = "{StringId.SettingsVisibility}";
    public const string ShortDatePatternWithoutTheDayOfWeek = "{StringId.ShortDatePatternWithoutTheDayOfWeek}";
    public const string ShortDateWithoutTheDayOfWeek = "{StringId.ShortDateWithoutTheDayOfWeek}";
    public const string ShowTheDayOfWeek = "{StringId.ShowTheDayOfWeek}";
    public const string TextColor = "{StringId.TextColor}";
    public const string TheDayOfWeekFormatPattern = "{StringId.TheDayOfWeekFormatPattern}";
    public const string TimeScaleGroupGeneral = "{StringId.TimeScaleGroupGeneral}";
    public const string TimeScaleGroupSeparators = "{StringId.TimeScaleGroupSeparators}";
    public const string WeekSeparatorSettings = "{StringId.WeekSeparatorSettings}";
    public const string YearSeparatorSettings = "{StringId.YearSeparatorSettings}";
}
