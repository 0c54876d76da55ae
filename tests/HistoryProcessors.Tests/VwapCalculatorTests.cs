using HistoryProcessorVwap;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace HistoryProcessors.Tests;

// The VWAP processor ends the program at its guard here; its calculator (VwapCalculator and its ranges) is tested on its own.
public class VwapCalculatorTests
{
    [Fact]
    public void BarsGiveVolumeWeightedAverageAndAnUpdateReplacesTheLastBar()
    {
        var t0 = new DateTime(2024, 1, 2, 10, 0, 0, DateTimeKind.Utc);
        var calculator = new VwapCalculator(VwapCalculationType.Cumulative, VwapDataType.VolumeBased, VwapStdCalculationType.VWAPVariance);
        calculator.Initialize(new Interval<DateTime>(t0, t0.AddDays(1)));

        calculator.Calculate(new VWAPSourceItem { Time = t0, Price = 10, Size = 1, Close = 10 });
        calculator.Calculate(new VWAPSourceItem { Time = t0.AddMinutes(1), Price = 12, Size = 3, Close = 12 });
        Assert.Equal(new[] { 10.0, 11.5 }, calculator.CurrentRange.VWAPs.Values.Select(v => v.Value));
        Assert.Equal(0.866, Math.Round(calculator.CurrentRange.Last().STDCoefficient, 3)); // sqrt(532/4 - 11.5²)

        // The second bar grows to 14: its share is replaced, not added: (10 + 3·14) / 4.
        calculator.Calculate(new VWAPSourceItem { Time = t0.AddMinutes(1), Price = 14, Size = 3, Close = 14 }, updateExisting: false);
        Assert.Equal(new[] { 10.0, 13.0 }, calculator.CurrentRange.VWAPs.Values.Select(v => v.Value));
        Assert.Equal(VwapDirection.Up, calculator.CurrentRange.Last().Direction);
    }
}
