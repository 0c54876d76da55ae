using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

// 007's chart classes in place of the ones written for them, on the VWAP tests' headless chart.
public class ChartTwinsTests : IDisposable
{
    private readonly List<Chart> charts = new();

    // the charts are disposed after each test, so their timers and calculations don't load the tests that follow
    public void Dispose() => this.charts.ForEach(c => c.Dispose());

    private Chart OpenChart(string symbol)
    {
        var chart = (Chart)typeof(VwapChartTests).GetMethod("OpenChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, [VwapTestVendor.Symbol(symbol)])!;
        this.charts.Add(chart);
        return chart;
    }

    private static void Draw(Chart chart) =>
        typeof(VwapChartTests).GetMethod("Draw", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, [chart, Color.Red]);

    private static object Get(object owner, string name) =>
        owner.GetType().GetProperty(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(owner)
        ?? owner.GetType().GetField(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(owner)!;

    // A long price-targets drawing (entry 100, TP 101, SL 98) over bars that all span 99 to 101.5: its measurements find
    // the take profit hit on the entry bar (the up area's crossed part there), the risk/reward 0.5 and the labels of the
    // extended view.
    [Fact]
    public void Price_targets_drawing_finds_the_take_profit_hit_and_labels_its_risk_reward() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("PT1");
        var tool = (PriceTargetsDataCacheTool)DataCacheTool.Create(DrawingType.PriceTargets);
        tool.Symbol = chart.Model.Symbol;
        var data = chart.MainCashItemSeries.CashItem.historicalData;
        double[] prices = [100, 100, 98, 101];
        for (int i = 0; i < 4; i++)
        {
            tool.Points[i][0] = data[i == 1 ? 5 : 20, SeekOriginHistory.End].TicksLeft;
            tool.Points[i][1] = prices[i];
        }
        tool.GetType().GetProperty("LabelView", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(tool, 4); // Extended
        tool.GetType().GetProperty("EnableAlwaysShowStats", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(tool, true);
        chart.Drawings.Add(tool);
        var view = Assert.Single(chart.ToolsRenderer.AllTools, v => v.dataCacheTool == tool);

        Draw(chart);

        var targets = Get(view, "priceTargetsView");
        var up = Get(targets, "UpArea");
        var down = Get(targets, "DownArea");
        Assert.True((bool)up.GetType().GetMethod("LimitationsReached")!.Invoke(up, null)!);
        Assert.False((bool)down.GetType().GetMethod("LimitationsReached")!.Invoke(down, null)!);
        var target = (Rectangle)Get(up, "TargetRectangle");
        var crossed = (Rectangle)Get(up, "CrossRectangle");
        Assert.True(crossed.Left > target.Left && crossed.Right < target.Right && crossed.Y == target.Y && crossed.Height == target.Height);
        Assert.Equal(chart.MainWindow.CoordinatesConverter.GetChartY(101), target.Top, 1.0);
        Assert.Contains("0.5", (string)Get(targets, "LabelMiddleText"));
        Assert.Contains(tool.Symbol.FormatPrice(101), (string)Get(targets, "LabelUpperText"));
        Assert.Contains(tool.Symbol.FormatPrice(98), (string)Get(targets, "LabelLowerText"));
    });

    private static SettingItem Find(IEnumerable<SettingItem> items, string name) =>
        items.Select(i => i.Name == name ? i : i.Value is IEnumerable<SettingItem> inner ? Find(inner, name) : null).FirstOrDefault(i => i != null);

    private static VolumeAnalysisData Levels(double poc, double other) => new()
    {
        Total = new VolumeAnalysisItem { Volume = 15 },
        PriceLevels = new Dictionary<double, VolumeAnalysisItem> { [poc] = new() { Volume = 10 }, [other] = new() { Volume = 5 } },
    };

    // The cluster chart's POC extension lines, switched on in its settings over bars whose volume analysis is in: the POC
    // of the bar three back (102, above every later bar) runs on; the one of the bar two back (100) ends at the next bar,
    // which trades through it.
    [Fact]
    public void Cluster_chart_extends_each_bars_poc_until_a_later_bar_trades_through_it() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("PE1");
        var history = chart.MainCashItemSeries.CashItem.historicalData;
        chart.VolumeAnalysisRenderersSet.ClusterVisible = true;
        for (int i = 0; i < 200 && history.VolumeAnalysisCalculationProgress?.State != VolumeAnalysisCalculationState.Finished; i++)
            Thread.Sleep(50);
        history[3, SeekOriginHistory.End].VolumeAnalysisData = Levels(102, 100);
        history[2, SeekOriginHistory.End].VolumeAnalysisData = Levels(100, 101);
        var renderer = chart.VolumeAnalysisRenderersSet.ClusterChartRenderer;
        var settings = renderer.Settings;
        Find(settings, "ExtendPOCUntilIntersection").Value = true;

        renderer.Settings = settings;

        var manager = Get(renderer, "extensionsLinesManager");
        IEnumerable<object> Lines() => ((System.Collections.IEnumerable)Get(manager, "ExtensionsLinesInfo")).Cast<object>();
        for (int i = 0; i < 200 && Lines().Count() < 2; i++)
            Thread.Sleep(50);
        var lines = Lines().ToDictionary(l => (double)Get(l, "Price"), l => (Start: (long)Get(l, "TimeStart"), End: (long)Get(l, "TimeEnd")));
        Assert.Equal([100d, 102d], lines.Keys.Order());
        Assert.Equal((history[3, SeekOriginHistory.End].TicksLeft, long.MaxValue), lines[102]);
        Assert.Equal((history[2, SeekOriginHistory.End].TicksLeft, history[1, SeekOriginHistory.End].TicksLeft), lines[100]);
    });

    // The cluster chart switched on, off and on again, then the chart switched to another symbol: the new history's
    // volume analysis is calculated (the first history's calculation, released when the cluster was switched off, is
    // not released a second time).
    [Fact]
    public void Cluster_chart_switched_off_and_on_calculates_the_next_symbols_volume_analysis() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("PE2");
        var first = chart.MainCashItemSeries.CashItem.historicalData;
        chart.VolumeAnalysisRenderersSet.ClusterVisible = true;
        chart.VolumeAnalysisRenderersSet.ClusterVisible = false;
        chart.VolumeAnalysisRenderersSet.ClusterVisible = true;

        chart.Model.Symbol = VwapTestVendor.Symbol("PE3");
        chart.RefreshChart();

        for (int i = 0; i < 1200 && chart.MainCashItemSeries.CashItem.historicalData is var h && (h == first || h.VolumeAnalysisCalculationProgress?.State != VolumeAnalysisCalculationState.Finished); i++)
            Thread.Sleep(50);
        Assert.NotSame(first, chart.MainCashItemSeries.CashItem.historicalData);
        Assert.Equal(VolumeAnalysisCalculationState.Finished, chart.MainCashItemSeries.CashItem.historicalData.VolumeAnalysisCalculationProgress?.State);
    });

    // A bar that closes before its volume analysis is in leaves no POC line, and the new bars after it still update the
    // lines (the new bar's update threw: it read the missing profile, then a field's list emptied by the bars skipped).
    [Fact]
    public void Cluster_chart_poc_lines_update_on_new_bars_without_volume_analysis() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("PE2");
        var history = chart.MainCashItemSeries.CashItem.historicalData;
        chart.VolumeAnalysisRenderersSet.ClusterVisible = true;
        for (int i = 0; i < 1200 && history.VolumeAnalysisCalculationProgress?.State != VolumeAnalysisCalculationState.Finished; i++)
            Thread.Sleep(50);
        history[2, SeekOriginHistory.End].VolumeAnalysisData = Levels(100, 101);
        var renderer = chart.VolumeAnalysisRenderersSet.ClusterChartRenderer;
        var settings = renderer.Settings;
        Find(settings, "ExtendPOCUntilIntersection").Value = true;
        renderer.Settings = settings;
        var manager = Get(renderer, "extensionsLinesManager");
        for (int i = 0; i < 1200 && !((System.Collections.IEnumerable)Get(manager, "ExtensionsLinesInfo")).Cast<object>().Any(); i++)
            Thread.Sleep(50);
        history[1, SeekOriginHistory.End].VolumeAnalysisData = null;

        var update = manager.GetType().GetMethod("Update")!;
        for (int i = 0; i < 4; i++)
            update.Invoke(manager, [history, ClusterChartDataSourceUpdateReason.ItemCreated]);

        Assert.True((bool)Get(manager, "IsUpdated"));
    });

    private static object Vwap(string method, params object[] args) =>
        typeof(VwapChartTests).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, args)!;

    // A deviation band's forward extension (its upper and lower lines carried right from the finished range, the lines of
    // PluginHelpers' IndicatorInterval and TimeInterval) is drawn in its own colour on both sides of the VWAP's forward line.
    [Fact]
    public void Vwap_deviation_forward_extension_is_drawn_on_both_sides_of_the_vwap_extension() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("VWP6");
        var renderer = Vwap("ShowVwap", chart, (Action<List<SettingItem>>)(items =>
        {
            void Set(string name, object value) => Vwap("Set", items, name, value);
            Set("ShowForwardExtensions", true);
            Set("ForwardVwapExtensionLine", Vwap("Line", Color.Lime));
            Set("{STD.PrefixEnabled}2", true);
            Set("{STD.PrefixForwardExtensionsType}2", new SelectItem("Line", 1));
            Set("{STD.PrefixForwardExtensionsLineStyle}2", Vwap("Line", Color.Blue));
        }));
        var extensions = Vwap("Field", renderer, "vwapForwardExtensionDrawer");
        for (int i = 0; i < 200 && !(bool)Get(extensions, "IsRecalculated"); i++)
            Thread.Sleep(50);

        var vwapLine = (List<int>)Vwap("Draw", chart, Color.Lime);
        var band = (List<int>)Vwap("Draw", chart, Color.Blue);

        Assert.NotEmpty(vwapLine);
        Assert.True(band.Min() < vwapLine.Min() && band.Max() > vwapLine.Max());
    });

    // The chart trading overlay's "Trades" settings are the trade markers' style (Plugins/ChartTradingTools'
    // ChartTradingToolsDrawableItem): loaded with trades switched on, labels and the big marker, the overlay shows trades
    // with billets and the markers' icon font takes the size. (The overlay's whole settings list isn't made here: its
    // position, order and bracket styles fail on the headless host's markers, so the test loads the trades group alone.)
    [Fact]
    public void Trading_overlay_trades_settings_show_trades_with_billets_and_the_chosen_marker_size() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("UT1");
        var overlay = chart.EvnorixChartTradingToolsRenderer;
        var style = Get(overlay, "userTradeTradingToolStyle");
        var trades = (IList<SettingItem>)Get(style, "Settings");
        Find(trades, "Visible").Value = true;
        Find(trades, "ShowTradeBillets").Value = new SelectItem("", 1);
        Find(trades, "TradeMarkerSize").Value = new SelectItem("", 24);

        overlay.Settings = [new SettingItemGroup("{Strings.Trading}", new List<SettingItem> { new SettingItemGroup("{Strings.Trades}", trades) })];

        Assert.True(overlay.ShowTrades);
        Assert.True(overlay.ShowTradeBillets);
        Assert.Equal(24, ((System.Drawing.Font)Get(style, "TradeMarkerIconFont")).Size);
    });

    // A selected horizontal line's drawing toolbar has a button of the line's colour (src's LineOptionsColorItem): it shows
    // the line's colour, and a colour set on it becomes the drawing's line colour.
    [Fact]
    public void Drawing_toolbar_line_colour_button_shows_and_sets_the_lines_colour() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart("LC1");
        var tool = DataCacheTool.Create(DrawingType.HorizontalLine);
        tool.Symbol = chart.Model.Symbol;
        tool.Points[0][0] = chart.MainCashItemSeries.CashItem.historicalData[10, SeekOriginHistory.End].TicksLeft;
        tool.Points[0][1] = 100;
        chart.Drawings.Add(tool);
        var view = Assert.Single(chart.ToolsRenderer.AllTools, v => v.dataCacheTool == tool);
        var selection = Get(view, "Selection");
        selection.GetType().GetProperty("CurrentState", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(selection, SelectionState.Selected);
        var toolbar = Get(chart, "DrawingSettingsToolbarRenderer");
        object button = null;
        // the chart's own drawing may rebuild the buttons meanwhile: built again until the button is found
        for (int i = 0; i < 1200 && button == null; i++)
        {
            foreach (var step in new[] { "UpdateActiveToolView", "RebuildButtons" })
                toolbar.GetType().GetMethod(step, BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(toolbar, null);
            button = ((System.Collections.IEnumerable)Get(toolbar, "buttons")).Cast<object>().ToArray().FirstOrDefault(b => b?.GetType().Name == "LineOptionsColorItem");
        }
        Assert.NotNull(button);
        var line = (LineOptions)Find(tool.ContextSettings, Get(Get(button, "SettingItem"), "Name").ToString()).Value;
        var color = button.GetType().GetProperty("Color")!;
        Assert.Equal(line.Color, (Color)color.GetValue(button)!);

        color.SetValue(button, Color.FromArgb(255, 1, 2, 3));

        var name = Get(Get(button, "SettingItem"), "Name").ToString();
        Assert.Equal(Color.FromArgb(255, 1, 2, 3), ((LineOptions)Find(tool.ContextSettings, name).Value).Color);
    });
}
