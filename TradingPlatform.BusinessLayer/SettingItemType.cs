namespace TradingPlatform.BusinessLayer;

/// <summary>The kind of a setting, which picks its editor.</summary>
public enum SettingItemType
{
    Int, Double, String, Boolean, DateTime, Selector, TimeZone, Symbol, Account, Group, Custom, Color, Long, ILong,
    SecretText, NullableDateTime, FileLookup, FolderLookup, TimeSpan, ResetTimeSpan, Radio, RSS, IndicatorComboBox,
    SettingItemIndicatorMultipleComboBox, WeekDayList, Condition, Alert, Symbols, MultipleFilePath, ResetTimeFrame,
    LineOptions, FibonacciLevelOptions, IxvevioFibonacciLevelOptions, Point, DrawingTimeFrameVisibilityItem,
    LocalBoolean, OAuthButton, NullableInt, ClusterColoringLevelsCollection, KeyValue, QuestradeButton,
    TDAmeritradeButton, EtradeButton, CopyButton, IBKRButton, Condition2, IntList, DoubleList, Virtual, HotkeyList,
    FontWrite, File, Label, PairColor, Period, Object,
    /// <summary>A text alignment (left, centre, right).</summary>
    Alignment,
    /// <summary>046's order entry quick buttons.</summary>
    QuickButtons,
    /// <summary>A number with a link beside it (<see cref="SettingItemDoubleWithLink"/>).</summary>
    DoubleWithLink,
    // the chart overlays' names
    Bool = Boolean,
    Enum = Selector,
}
