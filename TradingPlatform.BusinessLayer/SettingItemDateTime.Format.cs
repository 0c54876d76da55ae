namespace TradingPlatform.BusinessLayer;

/// <summary>The editor's format of a date-time setting, and its value read by a cast.</summary>
public partial class SettingItemDateTime
{
    public DatePickerFormat Format { get; set; } = DatePickerFormat.DateAndTime;

    public static explicit operator DateTime(SettingItemDateTime item) => item == null ? default : (DateTime)item.Value;
}
