namespace TradingPlatform.BusinessLayer;

public partial class SettingItemSlider
{
    /// <summary>The number of steps between the slider's limits (046's order entry clamps a quick-button result to it).</summary>
    public ulong StepsCount => (ulong)Math.Max(0L, (long)this.Maximum - this.Minimum);
}
