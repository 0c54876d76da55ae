using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

/// <summary>The side profile's custom range on a headless chart.</summary>
public class ChartRenderersTests
{
    // A custom range profile switched off, reloaded while off (as the chart reloads its profiles) and switched on again
    // starts its delayed reload instead of failing on the reload it cancelled before.
    [Fact]
    public void Custom_range_profile_switched_off_and_on_again_reloads() => ChartPanelClassTests.Branded(() =>
    {
        var chart = VwapChartTests.OpenChart(VwapTestVendor.Symbol("CRP1"));
        var now = DateTime.UtcNow;
        var item = new ChartSideProfileRendererChartCustomRangeItem("range", chart, new Interval<DateTime>(now.AddHours(-1), now), true,
            new VolumeProfileContentSettings(0), chart.DateTimeProvider, () => null);

        item.Reload(false);
        item.SetEnabled(false);
        item.Reload(false);
        item.SetEnabled(true);

        Assert.True(item.Enabled);
        item.SetEnabled(false);
        item.Reload(false);
    });
}
