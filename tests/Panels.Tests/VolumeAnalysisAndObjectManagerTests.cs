using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

/// <summary>The chart's volume-analysis screen and object manager, each opened on a headless 007 chart.</summary>
public class VolumeAnalysisAndObjectManagerTests
{
    private sealed class ProbeIndicator : Indicator
    {
        public ProbeIndicator()
        {
            this.Name = "Probe";
            this.AddLineSeries("line", Color.Red, 1, LineStyle.Solid);
        }
    }

    /// <summary>The host's managers that the chart enumerates (its alerts) answer an empty list; the window's
    /// Create… methods (its rendering control) answer a headless object.</summary>
    public class EnumerableHeadless : Headless
    {
        protected override object Invoke(System.Reflection.MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name.StartsWith("Create") && targetMethod.ReturnType.IsInterface)
                return typeof(System.Reflection.DispatchProxy).GetMethod(nameof(System.Reflection.DispatchProxy.Create), 2, Type.EmptyTypes)!
                    .MakeGenericMethod(targetMethod.ReturnType, typeof(EnumerableHeadless)).Invoke(null, null);
            if (targetMethod.Name != nameof(System.Collections.IEnumerable.GetEnumerator))
                return base.Invoke(targetMethod, args);
            var type = targetMethod.ReturnType.IsGenericType ? targetMethod.ReturnType.GetGenericArguments()[0] : typeof(object);
            var empty = Array.CreateInstance(type, 0);
            return typeof(IEnumerable<>).MakeGenericType(type).GetMethod(nameof(IEnumerable<object>.GetEnumerator))!.Invoke(empty, null);
        }
    }

    /// <summary>Forwards to the installed host; its alerts manager answers an empty list.</summary>
    public class AlertsFreeApplication : System.Reflection.DispatchProxy
    {
        public IApplication Inner;
        private readonly object alerts = System.Reflection.DispatchProxy.Create<TradingPlatform.PresentationLayer.Plugins.CustomActions.IAlertsManager, EnumerableHeadless>();

        protected override object Invoke(System.Reflection.MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name == "get_Alerts")
                return this.alerts;
            try { return targetMethod.Invoke(this.Inner, args); }
            catch (System.Reflection.TargetInvocationException e) { throw e.InnerException!; }
        }
    }

    private static Chart NewChart()
    {
        var application = Headless.InstallApplication();
        // the host as installed (by whichever test came first), but with an empty alerts list for the chart's first
        // making to read (its static alert observer); the host is put back after
        var host = System.Reflection.DispatchProxy.Create<IApplication, AlertsFreeApplication>();
        ((AlertsFreeApplication)(object)host).Inner = application;
        var instance = typeof(Application).GetProperty(nameof(Application.Instance))!;
        instance.SetValue(null, host);
        // Resources.Initialize needs the hidden font family name (a marker here): every font the chart draws with
        var fonts = Resources.Fonts ?? (Fonts)System.Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(typeof(Fonts));
        foreach (var field in typeof(Fonts).GetFields(System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance))
            if (field.GetValue(fonts) == null && field.FieldType == typeof(Font))
                field.SetValue(fonts, new Font(FontFamily.GenericSansSerif, 9f));
            else if (field.GetValue(fonts) == null && field.FieldType == typeof(FontFamily))
                field.SetValue(fonts, FontFamily.GenericSansSerif);
        typeof(Resources).GetProperty(nameof(Resources.Fonts))!.SetValue(null, fonts);
        try
        {
            return new Chart(System.Reflection.DispatchProxy.Create<INativeWindow, EnumerableHeadless>(), null, null);
        }
        finally
        {
            instance.SetValue(null, application);
        }
    }

    // The chart's volume-analysis bar opens the screen on the time histogram: its visible box switches the histogram on the chart.
    [Fact]
    public void Time_histogram_screen_switches_the_histogram_on_the_chart()
    {
        var chart = NewChart();
        Assert.False(chart.VolumeAnalysisRenderersSet.TimeHistogramVisible);
        var screen = PanelTests.Open<VolumeAnalysisPlugin.VolumeAnalysisScreen>("VolumeAnalysisScreen", new PluginParameters
        {
            { "PARAMETER", new VolumeAnalysisParameters { Type = VolumeAnalysisPluginType.TimeHistogram, Parameter = chart.VolumeAnalysisRenderersSet.TimeHistogramRenderer, Chart = chart, SymbolVolumeType = SymbolVolumeType.Volume } },
        });

        var visible = ((Headless)(object)screen.Window.Browser).Handlers.Keys.Single(k => k.Id.StartsWith("timeHistogram:visible") && k.Event == "change");
        Headless.Raise(screen.Window.Browser, visible.Id, "change", true);

        Assert.True(chart.VolumeAnalysisRenderersSet.TimeHistogramVisible);
    }

    // The chart panel names the kinds without "Chart" (LeftProfile): the screen takes that name for its left-profile
    // kind (the kinds were one enum under two sets of names) and its visible box switches the left profile.
    [Fact]
    public void Left_profile_screen_opened_under_the_chart_panels_name_switches_the_left_profile()
    {
        var chart = NewChart();
        Assert.False(chart.VolumeAnalysisRenderersSet.LeftProfileVisible);
        var screen = PanelTests.Open<VolumeAnalysisPlugin.VolumeAnalysisScreen>("VolumeAnalysisScreen", new PluginParameters
        {
            { "PARAMETER", new VolumeAnalysisParameters { Type = VolumeAnalysisPluginType.LeftProfile, Parameter = chart.VolumeAnalysisRenderersSet.LeftProfileRenderer, Chart = chart, SymbolVolumeType = SymbolVolumeType.Volume } },
        });

        var visible = ((Headless)(object)screen.Window.Browser).Handlers.Keys.Single(k => k.Id.StartsWith("sideProfile:visible") && k.Event == "change");
        Headless.Raise(screen.Window.Browser, visible.Id, "change", true);

        Assert.True(chart.VolumeAnalysisRenderersSet.LeftProfileVisible);
    }

    // The VWAP screen's Populate shows its window and keeps the settings button and VWAP rows it drew.
    [Fact]
    public void Vwap_screen_shows_its_window_without_replacing_its_markup()
    {
        var chart = NewChart();
        var screen = PanelTests.Open<VolumeAnalysisPlugin.VolumeAnalysisScreen>("VolumeAnalysisScreen", new PluginParameters
        {
            { "PARAMETER", new VolumeAnalysisParameters { Type = VolumeAnalysisPluginType.Vwap, Parameter = new ChartVwapRenderer[0], Chart = chart, SymbolVolumeType = SymbolVolumeType.Volume } },
        });

        var updates = ((Headless)(object)screen.Window.Browser).Updates;
        Assert.DoesNotContain(updates, u => u.Id == "VWAP" && u.Action == HtmlAction.InnerHTML);
        Assert.Contains(updates, u => u.Id == "VWAP" && u.Action == HtmlAction.Visible && u.Value == "true");
    }

    // The object manager lists the chart's indicator; its remove button takes the indicator off the chart.
    [Fact]
    public void Object_manager_lists_the_charts_indicator_and_removes_it()
    {
        var chart = NewChart();
        // as a saved chart restores it (the licence stand-in refuses a new indicator past its count; the chart has no history)
        chart.AddIndicator(new ProbeIndicator(), isRestored: true);
        Assert.Single(chart.IndicatorRenderers);

        var manager = PanelTests.Open<ObjectManagerPlugin.ObjectManagerPlugin>("ObjectManagerPlugin", new PluginParameters { { "PARAMETER", chart } });
        var remove = ((Headless)(object)manager.Window.Browser).Handlers.Keys.Single(k => k.Id.StartsWith("Probe:") && k.Id.EndsWith(":removeButton"));
        Headless.Raise(manager.Window.Browser, remove.Id, "onclick");

        Assert.Empty(chart.IndicatorRenderers);
    }
}
