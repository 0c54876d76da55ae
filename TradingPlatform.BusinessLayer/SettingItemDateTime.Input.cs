namespace TradingPlatform.BusinessLayer;

public partial class SettingItemDateTime
{
    /// <summary>Whether the editor applies the value on every input, not only when the edit is confirmed.</summary>
    public bool ApplyOnEachInput { get; set; }
}
