using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

/// <summary>007's chart leftovers: drawings and views brought in after the chart centre.</summary>
public class ChartDrawingsAndViewsTests
{
    // the host, and the fonts the drawings take (Resources.Initialize needs the hidden font family name, a marker here)
    private static void Install()
    {
        Headless.InstallApplication();
        var fonts = Resources.Fonts ?? (Fonts)System.Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(typeof(Fonts));
        foreach (var field in typeof(Fonts).GetFields(System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance))
            if (field.GetValue(fonts) == null && field.FieldType == typeof(System.Drawing.Font))
                field.SetValue(fonts, new System.Drawing.Font(System.Drawing.FontFamily.GenericSansSerif, 9f));
        typeof(Resources).GetProperty(nameof(Resources.Fonts))!.SetValue(null, fonts);
    }

    // The fixed-range volume profile drawn from the toolbar gets its view (src/VolumeProfileTools), which takes the
    // chart symbol's volume type into the drawing; the saved drawing (its own type) is made again by the factory.
    [Fact]
    public void Fixed_range_profile_gets_its_view_and_is_made_again_from_its_saved_type()
    {
        Install();
        var tool = DataCacheTool.Create(DrawingType.ProfileFixedRange);

        var view = ToolView.CreateToolView(tool, 1);

        Assert.Equal("CustomVolumeProfileToolView", view?.GetType().Name);
        view.GetType().GetProperty("SymbolVolumeType")!.SetValue(view, SymbolVolumeType.Ticks);
        Assert.Equal(SymbolVolumeType.Ticks, ((CustomProfileDataCacheTool)tool).SymbolVolumeType);
        Assert.IsType<CustomProfileDataCacheTool>(DataCacheTool.Create(tool.Type));
    }

    // The Ixvevio Fibonacci drawings the factory makes get views: the retracement move up/down (no case before) and the
    // price extension (its view was made only for another type name).
    [Theory]
    [InlineData(DrawingType.IxvevioFibonacciRetracementMoveUp, "IxvevioFibonacciRetracementMoveUpToolView")]
    [InlineData(DrawingType.IxvevioFibonacciRetracementMoveDown, "IxvevioFibonacciRetracementMoveDownToolView")]
    [InlineData(DrawingType.IxvevioFibonacciPriceExtension, "IxvevioFibonacciPriceExtensionToolView")]
    public void Ixvevio_fibonacci_drawings_get_their_views(DrawingType type, string viewName)
    {
        Install();

        var view = ToolView.CreateToolView(DataCacheTool.Create(type), 1);

        Assert.Equal(viewName, view?.GetType().Name);
    }

    // A drawing is saved, pasted and undone under its own Type: the tools whose Type differs from the toolbar's name got
    // no view (they were not shown) and were not made again from their Type (a paste or an undo gave nothing); five
    // tools gave another enum's numbers as their Type (the up arrow got the cross line's view, the arc the phi channel's).
    [Theory]
    [InlineData(DrawingType.FibonacciRetracement, DrawingType.Fibonacci, "FibonacciRetracementToolView")]
    [InlineData(DrawingType.Text, DrawingType.TEXT, "TextToolView")]
    [InlineData(DrawingType.EditableText, DrawingType.TEXT_FIXED, "TextToolView")]
    [InlineData(DrawingType.ButterflyGartley, DrawingType.Butterfly, "ButterflyGartleyToolView")]
    [InlineData(DrawingType.GannGrid, DrawingType.GannGridExtention, "GannGridToolView")]
    [InlineData(DrawingType.WingdingUp, DrawingType.ArrowUp, "UpArrowToolView")]
    [InlineData(DrawingType.ArcLine, DrawingType.Arc3P, "ArcToolView")]
    [InlineData(DrawingType.AndrewsPitchfork, DrawingType.AndrewsPitchfork, "AndrewsPitchforkToolView")]
    [InlineData(DrawingType.AlertHorizontalLine, DrawingType.AlertHorizontalLine, "AlertHorizontalLineToolView")]
    public void A_drawing_is_shown_and_made_again_under_its_own_type(DrawingType toolbarName, DrawingType ownType, string viewName)
    {
        Install();
        var tool = DataCacheTool.Create(toolbarName);
        Assert.Equal(ownType, tool.Type);

        Assert.Equal(viewName, ToolView.CreateToolView(tool, 1)?.GetType().Name);
        Assert.Equal(tool.GetType(), DataCacheTool.Create(tool.Type)?.GetType());
    }

    // A Fibonacci level with its own line fills its band in its line colour at the fill transparency, as the tool's
    // common fill does (before: opaque, covering the bars under it).
    [Fact]
    public void A_custom_fibonacci_levels_fill_lets_the_chart_show_through()
    {
        Install();
        var tool = (BaseFibonacciDataCacheTool)DataCacheTool.Create(DrawingType.FibonacciRetracement);
        var settings = tool.Settings.ToList();
        settings.Single(i => i.Name == "ShowFilledArea").Value = true;
        tool.Settings = settings;
        var level = new TradingPlatform.BusinessLayer.Utils.FibonacciLevelOptions(61.8) { UseCustom = true, Line = new TradingPlatform.BusinessLayer.Utils.ColorStyleWidth(System.Drawing.Color.Red, LineStyle.Solid, 1) };

        var fill = Assert.IsType<System.Drawing.SolidBrush>(tool.GetFibLineStyle(false, [level], 0).FillAreaBrush).Color;

        Assert.InRange(fill.A, 1, 254);
        Assert.Equal((255, 0, 0), (fill.R, fill.G, fill.B));
    }

    // The vertical alert line's settings carry its colour and its line options: the line options' colour, style and
    // width reach the line (before: the "Color" item was taken and the line options were never read).
    [Fact]
    public void The_vertical_alert_lines_line_options_reach_the_line()
    {
        Install();
        var tool = (AlertVerticalLineDataCacheTool)DataCacheTool.Create(DrawingType.AlertVerticalLine);
        var line = new LineOptions { Color = System.Drawing.Color.Magenta, Width = 4, LineStyle = LineStyle.Dash, Enabled = true };

        tool.Settings = [new SettingItemColor("Color", System.Drawing.Color.Magenta), new SettingItemLineOptions("LineOptions", line)];

        Assert.Equal((System.Drawing.Color.Magenta.ToArgb(), 4, LineStyle.Dash), (tool.LineColor.ToArgb(), tool.Width, tool.Style));
    }

    private sealed class CountingSeries : ChartBaseSeries
    {
        public override int Count => 100;
        public override double GetValue(int index, int level) => index;
    }

    // The discrete number scale (forward curve, series charts) thins the values in view to the ticks its width holds:
    // 10 values in view on a scale with room for 10 ticks all get a tick (before: thinned by all 100 values, one tick).
    [Fact]
    public void The_discrete_scale_ticks_the_values_in_view()
    {
        Install();
        var scale = new ChartNumberHorizontalDiscreteScaleRenderer(new ChartNumberScaleRendererSettings()) { Series = new CountingSeries(), Rectangle = new System.Drawing.Rectangle(0, 0, 380, 20) };

        var ticks = (List<double>)scale.GetType().GetMethod("GetStepPoints", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!.Invoke(scale, [0.0, 9.0, 20])!;

        Assert.Equal(10, ticks.Count);
    }

    private sealed class VolumeAnalysisIndicator : Indicator, IVolumeAnalysisIndicator
    {
        public bool IsRequirePriceLevelsCalculation => true;
        public void VolumeAnalysisData_Loaded() { }
    }

    // A volume-analysis indicator is removed from a chart whose history is not loaded yet (no symbol): it leaves the
    // chart and is stopped (before: the removal threw on the absent history and the indicator kept running).
    [Fact]
    public void A_volume_analysis_indicator_is_removed_from_a_chart_without_history()
    {
        Install();
        var chart = (Chart)typeof(VolumeAnalysisAndObjectManagerTests).GetMethod("NewChart", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)!.Invoke(null, null)!;
        var indicator = new VolumeAnalysisIndicator();
        var renderer = new ChartIndicatorRenderer(indicator, chart);
        chart.MainWindow.IndicatorStorageRenderer.Indicators.Add(renderer);

        chart.RemoveIndicator(renderer);

        Assert.DoesNotContain(renderer, chart.MainWindow.IndicatorStorageRenderer.Indicators);
        Assert.True(SpinWait.SpinUntil(() => indicator.StopRequested, 10000));
    }

    // 007's data latency observer (the time and sales and scalper panels' delay mark): a trade stamped 5 s ago on a live
    // connection is a delay; on a simulated connection it is none.
    [Fact]
    public void Latency_observer_reports_late_trades_of_a_live_connection_only()
    {
        var connection = AlertsAndTradesTestVendor.Connect("latency");
        try
        {
            var vendor = (AlertsAndTradesTestVendor)connection.Vendor;
            vendor.SendSymbol("DL1", 10);
            using var observer = new TradingPlatform.PresentationLayer.Plugins.Renderers.DataLatencyObserver { IsActive = true };
            observer.CurrentSymbol = connection.BusinessObjects.GetSymbol("DL1");
            var push = typeof(TradingPlatform.BusinessLayer.Integration.Vendor).GetMethod("PushMessage", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!;

            push.Invoke(vendor, new object[] { new Last("DL1", 10, 1, DateTime.UtcNow.AddSeconds(-5)) });
            Assert.True(observer.HasDataDelay);
            Assert.InRange(observer.DataLatency.TotalSeconds, 4, 60);

            connection.Type = ConnectionType.Simulation;
            push.Invoke(vendor, new object[] { new Last("DL1", 10, 1, DateTime.UtcNow.AddSeconds(-5)) });
            Assert.False(observer.HasDataDelay);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    public class PowerTradesItem : System.Reflection.DispatchProxy
    {
        public double Volume;
        protected override object Invoke(System.Reflection.MethodInfo m, object[] args) => m.Name == "get_CumulativeVolume" ? this.Volume : m.ReturnType.IsValueType ? Activator.CreateInstance(m.ReturnType) : null;
    }

    // The power-trades settings' filtered-volume colouring is the repository's mode (src/_): a zone whose volume reaches the
    // level is drawn in the level's colour, a smaller one in the default colour.
    [Fact]
    public void Filtered_volume_colouring_marks_zones_reaching_the_level()
    {
        var mode = (TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.ColoringModes.IPowerTradesColoringMode)Activator.CreateInstance(
            typeof(ToolView).Assembly.GetType("넎.FilteredVolumeColoringMode")!, true)!;
        Install();
        mode.OnThemeChanged(); // as the settings do: the theme's colours
        mode.GetType().GetProperty("Level1")!.SetValue(mode, new VolumeProfileCustomColoringLevel { IsChecked = true, Value = 500, LeftColor = System.Drawing.Color.Red });
        TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.PowerTradesArea Area(double volume)
        {
            var item = System.Reflection.DispatchProxy.Create<TradingPlatform.BusinessLayer.PowerTrades.IPowerTradesHistoryItem, PowerTradesItem>();
            ((PowerTradesItem)(object)item).Volume = volume;
            return new(item, "set", 0);
        }

        Assert.Equal(System.Drawing.Color.Red.ToArgb(), mode.GetStyle(Area(600)).Item1.Color.ToArgb());
        Assert.NotEqual(System.Drawing.Color.Red.ToArgb(), mode.GetStyle(Area(400)).Item1.Color.ToArgb());
    }

    // A Fibonacci drawing's levels (SettingItemFibonacciLevelOptions) get their editor in the settings container (before:
    // "unknown setting type"); its add button adds a level, which the drawing takes when the settings are applied.
    [Fact]
    public void A_level_added_in_a_fibonacci_drawings_settings_reaches_the_drawing()
    {
        Install();
        var tool = DataCacheTool.Create(DrawingType.FibonacciRetracement);
        int count = ((List<TradingPlatform.BusinessLayer.Utils.FibonacciLevelOptions>)tool.Settings.OfType<SettingItemFibonacciLevelOptions>().Single().Value).Count;
        var browser = Headless.Create<IHtmlBindable>();
        var container = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemContainerViewController(browser, "settings");
        container.Initialize();
        // the settings screen's "levels" group
        container.Settings = tool.Settings.OfType<SettingItemFibonacciLevelOptions>().ToList<SettingItem>();

        ((Headless)(object)browser).Handlers.Single(h => h.Key.Id.Contains("냄낕") && h.Key.Event == "click").Value(null, null);
        tool.Settings = container.Settings;

        var levels = (List<TradingPlatform.BusinessLayer.Utils.FibonacciLevelOptions>)tool.Settings.OfType<SettingItemFibonacciLevelOptions>().Single().Value;
        Assert.Equal(count + 1, levels.Count);
        Assert.True(levels[^1].IsEnabled);
    }

    // The price-scale menu's "week high" switches the level on: the chart's price-levels layer draws it, in the level's
    // line colour, at the high of the week's bars in the symbol's history.
    [Fact]
    public void A_switched_on_week_high_is_drawn_at_the_high_of_the_weeks_history() => ChartPanelClassTests.Branded(() =>
    {
        var chart = VwapChartTests.OpenChart(VwapTestVendor.Symbol("PLV1"));
        var item = (PriceLevelItem)typeof(ChartPriceLevelsRenderer).GetMethod("Item", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)!
            .Invoke(chart.PriceLevelsRenderer, [HighLowType.WeekHigh])!;
        var settings = item.Settings.ToList();
        settings.OfType<SettingItemLineOptions>().Single().Value = new LineOptions { Color = System.Drawing.Color.Magenta, Width = 1, LineStyle = LineStyle.Solid };
        item.Settings = settings;
        Assert.Empty(VwapChartTests.Draw(chart, System.Drawing.Color.Magenta));

        new TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View.ShowWeekHighChartCommand(chart).Execute();

        List<int> rows = [];
        Assert.True(SpinWait.SpinUntil(() => (rows = VwapChartTests.Draw(chart, System.Drawing.Color.Magenta)).Count > 0, 60000));
        double weekHigh = VwapTestVendor.Bars().Max(b => b.High);
        Assert.InRange(rows.Min(), (int)chart.MainWindow.PointsConverter.GetScreenY(weekHigh) - 1, (int)chart.MainWindow.PointsConverter.GetScreenY(weekHigh) + 1);
    });

    /// <summary>A drawing with its points at the given bars (counted from the last) and prices, drawn on a headless chart.</summary>
    private static (Chart Chart, ToolView View) Drawn(string symbol, DrawingType type, params (int Bar, double Price)[] points)
    {
        var chart = VwapChartTests.OpenChart(VwapTestVendor.Symbol(symbol));
        var tool = DataCacheTool.Create(type);
        tool.Symbol = chart.Model.Symbol;
        var data = chart.MainCashItemSeries.CashItem.historicalData;
        for (int i = 0; i < points.Length; i++)
            tool.Points[i] = [data[points[i].Bar, SeekOriginHistory.End].TicksLeft, points[i].Price];
        chart.Drawings.Add(tool);
        var view = Assert.Single(chart.ToolsRenderer.AllTools, v => v.dataCacheTool == tool);
        VwapChartTests.Draw(chart, System.Drawing.Color.Red);
        return (chart, view);
    }

    // Mended: a fan's 50% ray runs through the middle of the anchors' price span (it ran through 40%); a level switched
    // off and drawn again no longer selects the drawing where its ray was.
    [Fact]
    public void Fibonacci_fan_rays_sit_at_their_levels_and_a_hidden_ray_is_not_hit() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, view) = Drawn("FIB1", DrawingType.FibonacciFans, (40, 99.5), (20, 101));
        var half = ((FibonacciFansDataCacheTool)view.dataCacheTool).levelsOptions.Single(l => l.Level == 50);
        // the ray's far end: the mid price pushed 20 anchor spans on (99.5 + 0.75 * 21)
        Assert.InRange(half.screenPoints[0] - chart.MainWindow.PointsConverter.GetScreenY(99.5 + 0.75 * 21), -1.5, 1.5);
        int x = view.screenPoints[1][0], y = (view.screenPoints[0][1] + view.screenPoints[1][1]) / 2;
        Assert.True(view.IsSelectCheck(x, y, chart.MainWindow.ClientRectangle));

        half.IsEnabled = false;
        VwapChartTests.Draw(chart, System.Drawing.Color.Red);

        Assert.False(view.IsSelectCheck(x, y, chart.MainWindow.ClientRectangle));
        chart.Dispose();
    });

    // Mended: a phi channel's level 0 is its base line and level 1 runs through the third anchor (each sat one channel
    // width further); with the third anchor on the base line no level is drawn, and a hit test there throws no more.
    [Fact]
    public void Phi_channel_levels_start_at_the_base_line() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, view) = Drawn("FIB2", DrawingType.FibonacciPhiChannel, (40, 99.5), (20, 99.5), (30, 100.5));
        var levels = ((FibonacciPhiChannelDataCacheTool)view.dataCacheTool).levelsOptions;
        Assert.InRange(levels.Single(l => l.Level == 0).screenPoints[1] - view.screenPoints[0][1], -1, 1);
        Assert.InRange(levels.Single(l => l.Level == 1).screenPoints[1] - view.screenPoints[2][1], -1, 1);
        chart.Dispose();

        (chart, view) = Drawn("FIB3", DrawingType.FibonacciPhiChannel, (40, 99.5), (20, 99.5), (30, 99.5));
        Assert.False(view.IsSelectCheck(view.screenPoints[2][0], view.screenPoints[2][1] - 40, chart.MainWindow.ClientRectangle));
        chart.Dispose();
    });

    // Mended: a Gann fan whose two anchors meet draws no rays, and a hit test on it throws no more.
    [Fact]
    public void A_gann_fan_with_meeting_anchors_is_hit_tested() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, view) = Drawn("GAN1", DrawingType.GannFan, (30, 100), (30, 100));
        Assert.False(view.IsSelectCheck(view.screenPoints[0][0] + 40, view.screenPoints[0][1] - 40, chart.MainWindow.ClientRectangle));
        chart.Dispose();
    });
}
