namespace TradingPlatform.BusinessLayer;

public abstract partial class Indicator
{
    /// <summary>The name of the settings group a chart keeps an indicator's window and legend under (saved with the indicator's settings).</summary>
    public const string WindowSettingName = "Window";
}
