namespace TradingPlatform.BusinessLayer;

/// <summary>The editor's limits, step, precision and unit of a number setting.</summary>
public partial class SettingItemDouble
{
    public double Minimum { get; set; } = double.MinValue;
    public double Maximum { get; set; } = double.MaxValue;
    public double Increment { get; set; } = 1;
    public int DecimalPlaces { get; set; } = 2;
    public string Dimension { get; set; }
}
