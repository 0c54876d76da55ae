using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

/// <summary>007's chart leftovers (h/chartrest): drawings and views brought in after the chart centre.</summary>
public class ChartRestTests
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

    // 007's data latency observer (the time and sales and scalper panels' delay mark): a trade stamped 5 s ago on a live
    // connection is a delay; on a simulated connection it is none.
    [Fact]
    public void Latency_observer_reports_late_trades_of_a_live_connection_only()
    {
        var connection = MiscTestVendor.Connect("latency");
        try
        {
            var vendor = (MiscTestVendor)connection.Vendor;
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
}
