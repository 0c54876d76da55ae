using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace PresentationLayer.Tests;

/// <summary>Pieces of the chart's centre: scale conversion between relative and log, cluster merging, session assignments, a drawing's visibility per chart.</summary>
public class ChartCentreTests
{
    [Fact]
    public void ScaleTypeChangeKeepsThePriceShown()
    {
        var relative = new ChartSeriesRelativeDataConverter { BasisValue = 200 };
        var log = new ChartSeriesLogDataConverter { BasisValue = 200 };

        double shownRelative = relative.Calculate(250);
        Assert.Equal(25, shownRelative, 6);
        double shownLog = ChartSeriesDataConverter.Convert(shownRelative, relative, log);
        Assert.Equal(250, log.Revert(shownLog), 6);
    }

    [Fact]
    public void ClusterLevelsMergeIntoCoarserSteps()
    {
        var data = new VolumeAnalysisData
        {
            PriceLevels = new Dictionary<double, VolumeAnalysisItem>
            {
                [100.0] = new VolumeAnalysisItem { Volume = 1, BuyVolume = 1 },
                [100.5] = new VolumeAnalysisItem { Volume = 2, SellVolume = 2 },
                [101.0] = new VolumeAnalysisItem { Volume = 4, BuyVolume = 4 },
            },
        };

        var merged = new ClusterProcessor(data, 0.5).CreateAggregatedSnapshot(2).PriceLevels;

        Assert.Equal(new[] { 100.0, 101.0 }, merged.Keys.OrderBy(k => k));
        Assert.Equal(3, merged[100.0].Volume);
        Assert.Equal(4, merged[101.0].Volume);
    }

    // The profile's value area grows from the peak level towards the larger neighbour until it holds the percent of the
    // total; an empty level passed on the way (empty levels included) does not drop the level taken beside it.
    [Fact]
    public void ValueAreaStopsOnceItHoldsThePercentAcrossAnEmptyLevel()
    {
        var data = new VolumeAnalysisData
        {
            Total = new VolumeAnalysisItem { Volume = 150 },
            PriceLevels = new Dictionary<double, VolumeAnalysisItem>
            {
                [100.0] = new VolumeAnalysisItem { Volume = 10 },
                [100.5] = new VolumeAnalysisItem { Volume = 30 },
                [101.0] = new VolumeAnalysisItem { Volume = 100 },
                [102.0] = new VolumeAnalysisItem { Volume = 10 },
            },
        };
        const System.Reflection.BindingFlags any = System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic;
        var type = typeof(TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeProfileContentSettings).Assembly.GetType("TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeProfileData")!;
        var profile = type.GetMethod("Create", any)!.Invoke(null, [data, VolumeAnalysisField.Volume, true, double.MaxValue, double.MinValue, true, 0.5])!;

        // 70 % of 150 is 105: the peak (100) and the 30 below it hold 130; the empty 101.5 above is passed on the way
        dynamic range = type.GetMethod("GetValueAreaRange", any)!.Invoke(profile, [70.0])!;
        Assert.Equal((1, 3), ((int)range.BottomPriceIndex, (int)range.TopPriceIndex));
    }

    // A profile's price fields (the price of the largest volume, of the largest trade) read as the symbol's prices.
    [Fact]
    public void ProfilePriceFieldsShowInTheSymbolsPriceFormat()
    {
        var symbol = TestMarket.AddSymbol("VPP"); // tick 0.01
        var utils = typeof(TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.VolumeProfileContentSettings).Assembly.GetType("TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils.VolumeProfileUtils")!;
        var depth = utils.GetMethod("GetSymbolVolumeDepth", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Public)!;

        Assert.Equal(symbol.FormatPrice(101.5), depth.Invoke(null, [101.5, VolumeAnalysisField.MaxVolumePrice, symbol, null]));
        Assert.Equal("101.50", depth.Invoke(null, [101.5, VolumeAnalysisField.MaxOneTradeVolumePrice, symbol, null]));
    }

    [Fact]
    public void SymbolAssignmentWinsOverConnectionAssignment()
    {
        var assignments = new CustomSessionsAssignments();
        var told = new List<EntityLifecycle>();
        assignments.Updated += (_, e) => told.Add(e.Lifecycle);

        var byConnection = new CustomSessionsAssignment("c1") { ConnectionId = "conn" };
        var bySymbol = new CustomSessionsAssignment("c2") { ConnectionId = "conn", SymbolId = "ES" };
        assignments.Add(byConnection);
        assignments.Add(bySymbol);
        Core.Instance.CustomSessions.Add(new CustomSessionsContainer("Night", new TradingPlatform.BusinessLayer.TimeZone(), Array.Empty<CustomSession>(), "c2"));

        Assert.Equal("c2", assignments.Find("conn", null, "ES")?.Id);
        assignments.Delete(bySymbol.UniqueId);
        Assert.Null(assignments.Find("conn", null, "ES"));
        Assert.Equal(new[] { EntityLifecycle.Added, EntityLifecycle.Added, EntityLifecycle.Removed }, told);
    }

    // A rounded plate with a gradient fill and no size (a collapsed item) draws nothing, and painting goes on.
    [Fact]
    public void A_gradient_plate_of_no_size_draws_nothing()
    {
        var draw = typeof(ChartSeriesRelativeDataConverter).Assembly.GetType("DrawingHelpers.GraphicsDrawingExtensions", true)!
            .GetMethods(System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic)
            .Single(m => m.Name == "DrawRoundedRectangle" && m.GetParameters().Length == 13 && m.GetParameters()[4].ParameterType == typeof(System.Drawing.Color));
        using var bitmap = new System.Drawing.Bitmap(50, 50);
        using var graphics = System.Drawing.Graphics.FromImage(bitmap);
        using var pen = new System.Drawing.Pen(System.Drawing.Color.Black);

        draw.Invoke(null, [graphics, new System.Drawing.Rectangle(10, 10, 0, 20), 3, "", System.Drawing.Color.Red, System.Drawing.Color.Blue, System.Drawing.Color.Black, pen, false, null, null, false, false]);

        Assert.Equal(0, bitmap.GetPixel(10, 15).A);
    }

    [Fact]
    public void Drawing_hidden_on_a_chart_shows_again_after_its_settings_were_loaded_twice()
    {
        var config = new ChartVisibilityConfig();
        config.SetVisibilityOnChart(7, false);
        var saved = config.Settings;

        config.Settings = saved;
        config.Settings = saved;
        config.SetVisibilityOnChart(7, true);

        Assert.True(config.IsAllowed(7));
    }

    // The TPO interval selector's items carry the period their label names (M10 is ten minutes, H4 four hours).
    [Fact]
    public void Tpo_interval_items_carry_the_period_of_their_label()
    {
        var settings = System.Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(typeof(TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChartSettings));
        var items = (List<SelectItem>)settings.GetType()
            .GetMethod("IntervalsCollection", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)!.Invoke(settings, null)!;

        Assert.Equal(new object[] { Period.MIN5, new Period(BasePeriod.Minute, 10), Period.MIN30, Period.HOUR1, Period.HOUR4 }, items.Select(i => i.Value));
    }

    // The TPO profile's row count is drawn at the side its alignment names.
    [Fact]
    public void Tpo_row_count_right_alignment_draws_at_the_far_side()
    {
        var settings = (TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChartSettings)System.Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(typeof(TradingPlatform.PresentationLayer.Renderers.Chart.TPO.TPOChartSettings));

        settings.ProfileRowTextAligment = NativeAlignment.Right;

        Assert.Equal(System.Drawing.StringAlignment.Far, settings.profileRowStringFormat.Alignment);
    }

    // The merged ticks of the DOM surface sum their volumes; rebuilding the merged list again leaves the raw ticks' volumes as they were.
    [Fact]
    public void Dom_surface_merged_twice_keeps_the_raw_ticks_volumes()
    {
        var history = new TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceHistoricalData(null);
        var first = new TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceHistoryItem { TicksLeft = 1, VolumeAnalysisData = new VolumeAnalysisData { Total = new VolumeAnalysisItem { Volume = 2 } } };
        var second = new TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface.DomSurfaceHistoryItem { TicksLeft = 2, VolumeAnalysisData = new VolumeAnalysisData { Total = new VolumeAnalysisItem { Volume = 3 } } };
        typeof(HistoricalData).GetMethod("InsertRange", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)!.Invoke(history, [0, new IHistoryItem[] { first, second }]);

        history.Aggregate(2, true);
        history.Aggregate(2, true);

        Assert.Equal(2, first.VolumeAnalysisData.Total.Volume);
        Assert.Equal(5, history[0, SeekOriginHistory.Begin].VolumeAnalysisData.Total.Volume);
    }

    // A label drawn in the top-left corner of a chart window paints its text box there, offset by its distances.
    [Fact]
    public void Label_tool_is_drawn_in_its_corner()
    {
        TestApplication.Install();
        if (TradingPlatform.PresentationLayer.Plugins.Resources.Fonts == null)
            TradingPlatform.PresentationLayer.Plugins.Resources.Initialize();
        var window = new ChartWindow(null, null) { Rectangle = new System.Drawing.Rectangle(0, 0, 200, 100) };
        var label = new LabelDataCacheTool { CornerNum = 0, XDistance = 10, YDistance = 10, FontColor = System.Drawing.Color.Black };
        var view = new LabelToolView(label);
        using var bitmap = new System.Drawing.Bitmap(200, 100);
        using var graphics = System.Drawing.Graphics.FromImage(bitmap);

        view.Draw(graphics, window, null);

        var painted = (from x in Enumerable.Range(0, 200) from y in Enumerable.Range(0, 100) where bitmap.GetPixel(x, y).A != 0 select (x, y)).ToList();
        Assert.NotEmpty(painted);
        Assert.All(painted, p => Assert.True(p.x >= 10 && p.y >= 10 && p.y < 40));
    }

    /// <summary>A window's points converter that maps each screen coordinate to the same data value.</summary>
    public class SamePointsConverter : System.Reflection.DispatchProxy
    {
        protected override object? Invoke(System.Reflection.MethodInfo? targetMethod, object?[]? args) => args![0];
    }

    // A trend line dragged vertical (both ends on one X pixel) leaves the channel's third point where it was, not NaN.
    [Fact]
    public void Price_channel_with_a_vertical_trend_line_keeps_its_channel_point()
    {
        TestApplication.Install();
        if (TradingPlatform.PresentationLayer.Plugins.Resources.Fonts == null)
            TradingPlatform.PresentationLayer.Plugins.Resources.Initialize();
        var window = new ChartWindow(null, null) { PointsConverter = System.Reflection.DispatchProxy.Create<IPointsConverter, SamePointsConverter>() };
        var view = new PriceChannelToolView(new PriceChannelDataCacheTool()) { screenPoints = [[50, 10], [50, 60], [80, 30]] };

        var point = (double[])typeof(PriceChannelToolView).GetMethod("UpdateScreenPoints2", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)!
            .Invoke(view, [window, -1, true, false, null])!;

        Assert.Equal(new[] { 80.0, 30.0 }, point);
    }
}
