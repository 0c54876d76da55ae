namespace TradingPlatform.BusinessLayer;

/// <summary>The editor's limits, step and unit of a whole-number setting.</summary>
public partial class SettingItemInteger
{
    public int Minimum { get; set; } = int.MinValue;
    public int Maximum { get; set; } = int.MaxValue;
    public int Increment { get; set; } = 1;
    public string Dimension { get; set; }
}
