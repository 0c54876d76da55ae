using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

namespace Panels.Tests;

/// <summary>The chart's spread renderer settings, its wheel zoom, its overlay settings command and the side profile's custom range on a headless chart.</summary>
public class ChartRenderersTests
{
    /// <summary>A command processor that only records the commands it is given.</summary>
    public class RecordingProcessor : DispatchProxy
    {
        public readonly List<IChartCommand> Executed = new();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name == nameof(IChartCommandProcessor.ExecuteCommand))
                this.Executed.Add((IChartCommand)args[0]);
            return targetMethod.ReturnType.IsValueType && targetMethod.ReturnType != typeof(void) ? Activator.CreateInstance(targetMethod.ReturnType) : null;
        }
    }

    private static Chart NewChart()
        => (Chart)typeof(VolumeAnalysisAndObjectManagerTests).GetMethod("NewChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, null)!;

    private static string Marker(string name)
        => (string)typeof(Chart).Assembly.GetType("TradingPlatform.PresentationLayer.Plugins.Strings")!.GetField(name)!.GetValue(null)!;

    // The ask and bid text colours chosen on the spread's settings screen are the ones the renderer keeps.
    [Fact]
    public void Spread_renderer_keeps_the_text_colours_set_in_its_settings()
    {
        Headless.InstallApplication();
        var chart = NewChart();
        var renderer = (ChartSpreadRenderer)typeof(Chart).GetField("ChartSpreadRenderer", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(chart)!;
        IList<SettingItem> Items() => (IList<SettingItem>)renderer.Settings.Single().Value;

        var settings = renderer.Settings;
        var items = (IList<SettingItem>)settings.Single().Value;
        items.Single(i => i.Name == Marker("AskTextColor")).Value = Color.Red;
        items.Single(i => i.Name == Marker("BidTextColor")).Value = Color.Lime;
        renderer.Settings = settings;

        Assert.Equal(Color.Red, Items().Single(i => i.Name == Marker("AskTextColor")).Value);
        Assert.Equal(Color.Lime, Items().Single(i => i.Name == Marker("BidTextColor")).Value);
    }

    // A wheel step smaller than a full notch (as touchpads send) zooms in when it goes up and out when it goes down.
    [Fact]
    public void Small_wheel_steps_zoom_in_up_and_out_down()
    {
        Headless.InstallApplication();
        var processor = DispatchProxy.Create<IChartCommandProcessor, RecordingProcessor>();
        var zoom = new ChartZoomRenderer(Headless.Create<IScrollableChart>(), processor, Headless.Create<IModifierKeys>(), null);

        zoom.ProcessMouseWheel(new NativeMouseEventArgs(NativeMouseButtons.None, 0, 10, 10, 40));
        zoom.ProcessMouseWheel(new NativeMouseEventArgs(NativeMouseButtons.None, 0, 10, 10, -40));

        var executed = ((RecordingProcessor)(object)processor).Executed;
        Assert.Collection(executed, c => Assert.IsType<ZoomInChartCommand>(c), c => Assert.IsType<ZoomOutChartCommand>(c));
    }

    // The overlay settings screen adds the overlay through the callback it was given, also after the chart's menu has
    // disposed the command that opened it.
    [Fact]
    public void Overlay_settings_callback_adds_the_overlay_after_the_command_is_disposed()
    {
        Headless.InstallApplication();
        var chart = NewChart();
        var overlay = new ChartOverlay(chart, chart.ChartHistoryType);
        var command = new ShowOverlaySettingsChartCommand(overlay);

        command.Execute();
        var open = Headless.Commands.OfType<ApplicationCommandOpenPlugin>().Last(c => c.Parameters?.ContainsValue(overlay) == true);
        command.Dispose();
        open.Parameters.Values.OfType<Action>().Single()();

        Assert.Contains(overlay, chart.Overlays);
    }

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
