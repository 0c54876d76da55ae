// Chart centre: stand-in for the hidden string holder OsLocalization the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class OsLocalization
{
    public static class ChartCustomization
    {
        public static class SettingItemName
        {
            public const string Aggregation = "{OsLocalization.ChartCustomization.SettingItemName.Aggregation}";
            public const string BarSize = "{OsLocalization.ChartCustomization.SettingItemName.BarSize}";
            public const string ChartDrawingType = "{OsLocalization.ChartCustomization.SettingItemName.ChartDrawingType}";
            public const string CustomRangeFrom = "{OsLocalization.ChartCustomization.SettingItemName.CustomRangeFrom}";
            public const string CustomRangeTo = "{OsLocalization.ChartCustomization.SettingItemName.CustomRangeTo}";
            public const string CustomSessions = "{OsLocalization.ChartCustomization.SettingItemName.CustomSessions}";
            public const string CustomTickSize = "{OsLocalization.ChartCustomization.SettingItemName.CustomTickSize}";
            public const string DateTimeRange = "{OsLocalization.ChartCustomization.SettingItemName.DateTimeRange}";
            public const string Default = "{OsLocalization.ChartCustomization.SettingItemName.Default}";
            public const string ResetOnSessionBoundary = "{OsLocalization.ChartCustomization.SettingItemName.ResetOnSessionBoundary}";
            public const string TicksInOneBar = "{OsLocalization.ChartCustomization.SettingItemName.TicksInOneBar}";
            public const string TimeZone = "{OsLocalization.ChartCustomization.SettingItemName.TimeZone}";
            public const string UseCustomTickSize = "{OsLocalization.ChartCustomization.SettingItemName.UseCustomTickSize}";
        }
        public static class SettingItemText
        {
            public const string CustomTickSize = "{OsLocalization.ChartCustomization.SettingItemText.CustomTickSize}";
            public const string DefaultTimeZone = "{OsLocalization.ChartCustomization.SettingItemText.DefaultTimeZone}";
            public const string OnSessionClose = "{OsLocalization.ChartCustomization.SettingItemText.OnSessionClose}";
            public const string OnSessionOpen = "{OsLocalization.ChartCustomization.SettingItemText.OnSessionOpen}";
            public const string ResetExplicitly = "{OsLocalization.ChartCustomization.SettingItemText.ResetExplicitly}";
            public const string ResetOnSessionBoundary = "{OsLocalization.ChartCustomization.SettingItemText.ResetOnSessionBoundary}";
            public const string SessionsFilter = "{OsLocalization.ChartCustomization.SettingItemText.SessionsFilter}";
            public const string ShowAllSessions = "{OsLocalization.ChartCustomization.SettingItemText.ShowAllSessions}";
            public const string ShowNewCandleWhenSessionChanges = "{OsLocalization.ChartCustomization.SettingItemText.ShowNewCandleWhenSessionChanges}";
            public const string TimeZone = "{OsLocalization.ChartCustomization.SettingItemText.TimeZone}";
            public const string UseCustomTickSize = "{OsLocalization.ChartCustomization.SettingItemText.UseCustomTickSize}";
        }
        public static class SettingPage
        {
            public const string PageInformation = "{OsLocalization.ChartCustomization.SettingPage.PageInformation}";
        }
    }
    public static class Files
    {
        public const string FileHistoryRequestManager = "{OsLocalization.Files.FileHistoryRequestManager}";
    }
    public static class Ranges
    {
        public const string Range12Hours = "{OsLocalization.Ranges.Range12Hours}";
        public const string Range1Day = "{OsLocalization.Ranges.Range1Day}";
        public const string Range1Hour = "{OsLocalization.Ranges.Range1Hour}";
        public const string Range1Month = "{OsLocalization.Ranges.Range1Month}";
        public const string Range1Year = "{OsLocalization.Ranges.Range1Year}";
        public const string Range3Hours = "{OsLocalization.Ranges.Range3Hours}";
        public const string Range6Hours = "{OsLocalization.Ranges.Range6Hours}";
        public const string RangeLast16Years = "{OsLocalization.Ranges.RangeLast16Years}";
        public const string RangeLast2Months = "{OsLocalization.Ranges.RangeLast2Months}";
        public const string RangeLast2Weeks = "{OsLocalization.Ranges.RangeLast2Weeks}";
        public const string RangeLast2Years = "{OsLocalization.Ranges.RangeLast2Years}";
        public const string RangeLast32Years = "{OsLocalization.Ranges.RangeLast32Years}";
        public const string RangeLast48Hours = "{OsLocalization.Ranges.RangeLast48Hours}";
        public const string RangeLast4Months = "{OsLocalization.Ranges.RangeLast4Months}";
        public const string RangeLast4Years = "{OsLocalization.Ranges.RangeLast4Years}";
        public const string RangeLast7Days = "{OsLocalization.Ranges.RangeLast7Days}";
        public const string RangeLast80Hours = "{OsLocalization.Ranges.RangeLast80Hours}";
        public const string RangeLast8Years = "{OsLocalization.Ranges.RangeLast8Years}";
        public const string RangeNone = "{OsLocalization.Ranges.RangeNone}";
    }
}
