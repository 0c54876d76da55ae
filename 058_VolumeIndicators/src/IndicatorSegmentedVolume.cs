/*
 * Computes each bar's price change times its volume as a histogram, and smooths that series with a
 * built-in moving average drawn as a second line. OnInit attaches the average to a custom history
 * owned by this indicator. Each OnUpdate stores the new value in that history before reading the
 * average back.
 */
namespace VolumeIndicators;

using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;

/// <summary>
/// Segmented Volume Indicator (Volume-Weighted Price Analysis)
///
/// Main line: (close - close_prev) * volume - shows weighted volume/price differences
/// Signal line: Moving average of the main line - shows trend in the weighted movements
/// </summary>
public class IndicatorSegmentedVolume : Indicator
{
    /// <summary>
    /// Period also gates OnUpdate, so with 7 nothing is plotted until Count reaches 7.
    /// </summary>
    [InputParameter("Signal line period", 0, 1, 999, 0.01, 2)]
    public int Period = 7;

    [InputParameter("Type of moving average", 3, variants: new object[]
    {
        "Simple Moving Average", MaMode.SMA,
        "Exponential Moving Average", MaMode.EMA,
        "Smoothed Moving Average", MaMode.SMMA,
        "Linearly Weighted Moving Average", MaMode.LWMA,
    })]
    public MaMode MaType = MaMode.SMA;

    [InputParameter("Sources prices", 2, variants: new object[]
    {
        "Close", PriceType.Close,
        "Open", PriceType.Open,
        "High", PriceType.High,
        "Low", PriceType.Low,
        "Typical", PriceType.Typical,
        "Medium", PriceType.Median,
        "Weighted", PriceType.Weighted,
    })]
    public PriceType PriceType = PriceType.Close;

    [InputParameter("Calculation type", 4, variants: new object[]
    {
        "All available data", IndicatorCalculationType.AllAvailableData,
        "By period", IndicatorCalculationType.ByPeriod,
    })]
    public IndicatorCalculationType CalculationType = IndicatorCalculationType.AllAvailableData;

    private HistoricalDataCustom signalLineSource;
    private Indicator signalLine;

    public IndicatorSegmentedVolume() : base()
    {
        this.Name = "Segmented Volume";

        // Lines for drawing
        this.AddLineSeries("Main Line", Color.CadetBlue, 1, TradingPlatform.BusinessLayer.LineStyle.Histogram);
        this.AddLineSeries("Signal Line", Color.Red, 1, TradingPlatform.BusinessLayer.LineStyle.Solid);

        this.SeparateWindow = true;
    }

    protected override void OnInit()
    {
        // Built-in moving average
        this.signalLine = Core.Indicators.BuiltIn.MA(this.Period, PriceType.Close, this.MaType, this.CalculationType);
        // The average is fed only through this custom history, not the chart's own prices.
        this.signalLineSource = new HistoricalDataCustom(this);
        this.signalLineSource.AddIndicator(this.signalLine);
    }

    protected override void OnUpdate(UpdateArgs args)
    {
        if (this.Count < this.Period)
        {
            return;
        }

        // With Close 10.5 now, 10.0 before and volume 200, the bar is 0.5 × 200 = 100; a falling
        // price gives a negative bar.
        var result = (GetPrice(this.PriceType, 0) - GetPrice(this.PriceType, 1)) * Volume(0);

        this.signalLineSource.SetValue(0, 0, 0, result);
        SetValue(result);
        // Buffer 1 is the signal line, the second series added in the constructor.
        SetValue(this.signalLine.GetValue(), 1);
    }
}
