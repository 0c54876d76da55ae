namespace TradingPlatform.BusinessLayer;

public partial class SettingItemDateTime
{
    /// <summary>The earliest value the editor offers; default for no limit.</summary>
    public DateTime MinDate { get; set; }

    /// <summary>The latest value the editor offers; default for no limit.</summary>
    public DateTime MaxDate { get; set; }
}
