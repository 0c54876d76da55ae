namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The built-in average true range: a bar's true range is the largest of high - low, |high - previous close| and
/// |low - previous close| (the first bar: high - low); its line is their moving average over the period (SMA, EMA,
/// SMMA or LWMA, as MovingAverageIndicator smooths prices). Bars before the first full period get no value.
/// </summary>
public class AverageTrueRangeIndicator : Indicator
{
    [InputParameter("Period of ATR", 0, 1, 9999, 1, 0)]
    public int Period = 13;

    [InputParameter("Type of Moving Average", 1)]
    public MaMode MaType = MaMode.SMA;

    [InputParameter("Calculation type", 2)]
    public IndicatorCalculationType CalculationType = IndicatorCalculationType.AllAvailableData;

    private readonly List<double> trueRanges = new();

    public AverageTrueRangeIndicator()
    {
        this.Name = "Average True Range";
        this.SeparateWindow = true;
        this.AddLineSeries("ATR", System.Drawing.Color.CadetBlue, 1, LineStyle.Solid);
    }

    public override string ShortName => $"ATR ({this.Period}: {this.MaType})";

    protected override void OnInit() => this.trueRanges.Clear();

    protected override void OnClear() => this.trueRanges.Clear();

    protected override void OnUpdate(UpdateArgs args)
    {
        double high = this.High(), low = this.Low(), previousClose = this.Count > 1 ? this.Close(1) : double.NaN;
        double range = high - low;
        if (!double.IsNaN(previousClose))
            range = Math.Max(range, Math.Max(Math.Abs(high - previousClose), Math.Abs(low - previousClose)));

        // a new tick of the current bar replaces its range
        if (this.trueRanges.Count == this.Count)
            this.trueRanges[^1] = range;
        else
            this.trueRanges.Add(range);

        if (this.Period < 1 || this.trueRanges.Count < this.Period)
            return;

        var window = this.trueRanges.GetRange(this.trueRanges.Count - this.Period, this.Period);
        if (window.Any(double.IsNaN))
            return;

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
                double previous = this.CalculationType == IndicatorCalculationType.ByPeriod ? double.NaN : this.GetValue(1);
                if (double.IsNaN(previous))
                {
                    value = window[0];
                    for (int i = 1; i < this.Period; i++)
                        value += k * (window[i] - value);
                }
                else
                    value = previous + k * (window[^1] - previous);
                break;
            default:
                value = window.Average();
                break;
        }

        this.SetValue(value);
    }
}
