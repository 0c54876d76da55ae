using TradingPlatform.BusinessLayer;

namespace HistoryProcessors.Tests;

// Heiken-Ashi's processor ends the program at its guard here, so its smoothers are tested on their own.
public class SmootherTests
{
    [Fact]
    public void SmoothersAverageTheLastPeriodBars()
    {
        static double?[] Run(Smoothing.BarSmoother smoother) => new[] { 10.0, 12, 16 }.Select(p =>
        {
            var bar = new HistoryItemBar { Open = p, High = p, Low = p, Close = p };
            smoother.AddBar(bar);
            return (double?)smoother.Smooth(bar)?.Close;
        }).Select(v => v == null ? null : (double?)Math.Round(v.Value, 4)).ToArray();

        Assert.Equal(new double?[] { null, 11, 14 }, Run(new Smoothing.SimpleBarSmoother(2)));
        Assert.Equal(new double?[] { null, 11.6667, 14.5556 }, Run(new Smoothing.ExponentialBarSmoother(2)));
        Assert.Equal(new double?[] { null, 11.3333, 14.6667 }, Run(new Smoothing.LWMA(2)));
        Assert.Equal(new double?[] { null, 11, 13.5 }, Run(new Smoothing.SmoothedBarSmoother(2)));
    }
}
