namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The built-in moving average: simple (SMA), exponential (EMA, k = 2 / (period + 1)), smoothed (SMMA, k = 1 / period)
/// and linearly weighted (LWMA). A bar whose window holds a missing price (NaN) gets no value. EMA and SMMA start from
/// the SMA of their first full period; with ByPeriod they are worked out anew over the last period at every bar.
/// </summary>
public class MovingAverageIndicator : Indicator
{
    [InputParameter("Period of Moving Average", 0, 1, 9999, 1, 0)]
    public int Period = 9;

    [InputParameter("Sources prices for MA", 1)]
    public PriceType SourcePrice = PriceType.Close;

    [InputParameter("Type of Moving Average", 2)]
    public MaMode MaType = MaMode.SMA;

    [InputParameter("Calculation type", 3)]
    public IndicatorCalculationType CalculationType = IndicatorCalculationType.AllAvailableData;

    public MovingAverageIndicator()
    {
        this.Name = "Moving Average";
        this.AddLineSeries("MA", System.Drawing.Color.DodgerBlue, 1, LineStyle.Solid);
    }

    public override string ShortName => $"MA ({this.Period}: {this.MaType})";

    protected override void OnUpdate(UpdateArgs args)
    {
        if (this.Period < 1 || this.Count < this.Period)
            return;

        var window = new double[this.Period];
        for (int i = 0; i < this.Period; i++)
        {
            window[i] = this.GetPrice(this.SourcePrice, this.Period - 1 - i);
            if (double.IsNaN(window[i]))
                return;
        }

        double value;
        switch (this.MaType)
        {
            case MaMode.LWMA:
                double weighted = 0, weights = 0;
                for (int i = 0; i < this.Period; i++)
                {
                    weighted += window[i] * (i + 1);
                    weights += i + 1;
                }
                value = weighted / weights;
                break;
            case MaMode.EMA:
            case MaMode.SMMA:
                double k = this.MaType == MaMode.EMA ? 2.0 / (this.Period + 1) : 1.0 / this.Period;
                if (this.CalculationType == IndicatorCalculationType.ByPeriod)
                {
                    value = window[0];
                    for (int i = 1; i < this.Period; i++)
                        value += k * (window[i] - value);
                    break;
                }
                double previous = this.GetValue(1);
                value = double.IsNaN(previous) ? window.Average() : previous + k * (window[^1] - previous);
                break;
            default:
                value = window.Average();
                break;
        }

        this.SetValue(value);
    }
}
