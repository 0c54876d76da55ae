namespace TradingPlatform.BusinessLayer;

/// <summary>The progress of a long job (a history load) in percent, 0 to 100.</summary>
public class PercentageProgress
{
    private double percentage;

    public double Percentage
    {
        get => this.percentage;
        set => this.percentage = Math.Clamp(value, 0, 100);
    }

    public override string ToString() => $"{(int)this.percentage}%";
}
