using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace Panels.Tests;

// 007's chart info area: the on-chart buttons, the info window's item components, the chart template
// managers and the cursor-attached info window's placement, on a headless chart (its classes are internal: reflection).
public class ChartInfoTests
{
    private static readonly Assembly Plugins = typeof(Chart).Assembly;

    private static object New(string type, params object[] args) => Activator.CreateInstance(Plugins.GetType(type, true)!, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, args, null)!;

    private static object Call(object target, string name, params object[] args)
    {
        var method = target.GetType().GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).First(m => m.Name == name
            && m.GetParameters().Length == args.Length && m.GetParameters().Zip(args).All(p => p.Second == null ? !p.First.ParameterType.IsValueType : p.First.ParameterType.IsInstanceOfType(p.Second)));
        try { return method.Invoke(target, args); }
        catch (TargetInvocationException e) { throw e.InnerException!; }
    }

    private static T Get<T>(object target, string name) => (T)target.GetType().GetProperty(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)!.GetValue(target)!;

    private static void Set(object target, string name, object value) => target.GetType().GetProperty(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)!.SetValue(target, value);

    private static readonly string g_qf_NoValue = (string)Plugins.GetType("g.qf", true)!.GetMethod("낣냔")!.Invoke(null, null)!;

    private static ChartMouseNativeEventArgs Mouse(int x, int y) => new(null, null, new NativeMouseEventArgs(NativeMouseButtons.Left, 1, x, y, 0));

    // A chart button is laid out from its text where it is drawn; a left click inside it toggles it and tells its handlers.
    [Fact]
    public void A_chart_button_drawn_on_the_chart_toggles_and_tells_on_a_click() => ChartPanelClassTests.Branded(() =>
    {
        var button = New("ChartControls.ChartButton");
        Set(button, "Text", "Trade");
        using var bitmap = new Bitmap(300, 100);
        using (var g = Graphics.FromImage(bitmap))
            Call(button, "Draw", g, 20, 10);
        var rect = Get<Rectangle>(button, "ClientRectangle");
        Assert.Equal(new Point(20, 10), rect.Location);
        Assert.True(rect.Width > 10);
        int clicks = 0;
        var clicked = button.GetType().GetEvent("Clicked", BindingFlags.Instance | BindingFlags.NonPublic)!;
        var handler = (Delegate)(Action<object>)(_ => clicks++);
        clicked.GetAddMethod(true)!.Invoke(button, new object[] { Delegate.CreateDelegate(clicked.EventHandlerType!, handler.Target, handler.Method) });

        Call(button, "OnMouseMove", Mouse(25, 15));
        Assert.Equal("Hovered", Get<object>(button, "State").ToString());
        Call(button, "OnMouseDown", Mouse(25, 15));
        Assert.Equal("Pressed", Get<object>(button, "State").ToString());
        Call(button, "OnMouseUp", Mouse(25, 15));

        Assert.True(Get<bool>(button, "IsActive"));
        Assert.Equal(1, clicks);
        Call(button, "OnMouseUp", Mouse(5, 5)); // outside: nothing
        Assert.Equal(1, clicks);
    });

    private static (Chart Chart, System.Collections.IList Items) LoadedChartItems(string id)
    {
        var panel = ChartPanelClassTests.OpenChart<ChartPanel.ChartPanel>("ChartPanel", ChartPanelTestVendor.Symbol(id));
        var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");
        ChartPanelClassTests.Loaded(chart, s => s.HistoricalDataCount > 2);
        chart.MainWindow.Rectangle = new Rectangle(0, 0, 900, 400);
        var items = (System.Collections.IList)typeof(InfoWindowRenderer).GetField("allItems", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(chart.InfoWindowRenderer)!;
        return (chart, items);
    }

    // The chart's info window lists a bar's values through its top line component (the renderer's docked-at-top template).
    [Fact]
    public void The_info_window_lists_a_bars_values_in_its_top_line() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, items) = LoadedChartItems("CHI1");
        var top = typeof(InfoWindowRenderer).GetField("topTemplate", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(chart.InfoWindowRenderer)!;
        Assert.Equal("ChartInfo.ItemRightComponent", top.GetType().FullName);
        var series = chart.MainCashItemSeries;
        int bar = 1;
        foreach (var item in items)
            Call(item, "UpdateValue", new InfoWindowData { BarIndex = bar });

        using var bitmap = new Bitmap(900, 400);
        using (var g = Graphics.FromImage(bitmap))
            Call(top, "Draw", g, chart.MainWindow, items);

        Assert.Contains(items.Cast<object>(), i => Get<string>(i, "FormattedValue") == chart.Instrument.FormatPrice(series.GetValue(bar, 3)));
        var bounds = Get<Rectangle>(top, "Bounds");
        Assert.Equal(new Point(chart.MainWindow.ClientRectangle.X + 3, chart.MainWindow.ClientRectangle.Y + 3), bounds.Location);
        Assert.True(bounds.Width > 100);
    });

    // Mended: the info window hides the items without a value (its HideNAValues) — they carry the items' own no-value
    // text, which the written stand-in compared against another text ("---"), so they were never hidden.
    [Fact]
    public void Items_without_a_value_are_hidden_from_the_info_window_line() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, items) = LoadedChartItems("CHI2");
        var line = typeof(InfoWindowRenderer).GetField("bottomTemplate", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(chart.InfoWindowRenderer)!;
        foreach (var item in items)
            Call(item, "UpdateValue", new InfoWindowData { BarIndex = -1 });
        using var bitmap = new Bitmap(900, 400);
        using var g = Graphics.FromImage(bitmap);

        Set(line, "HideNAValues", false);
        Call(line, "Draw", g, chart.MainWindow, items);
        int shown = Get<Rectangle>(line, "Bounds").Width;
        Set(line, "HideNAValues", true);
        Call(line, "Draw", g, chart.MainWindow, items);

        Assert.Contains(items.Cast<object>(), i => Get<bool>(i, "Visible") && Get<string>(i, "FormattedValue") == g_qf_NoValue);
        Assert.True(Get<Rectangle>(line, "Bounds").Width < shown);
    });

    private sealed class Priority(string id, int sortIndex) : IVisualPriority
    {
        public string Id => id;
        public bool Visible { get; set; } = true;
        public int SortIndex { get; set; } = sortIndex;
        public int RowIndex { get; set; }
        public string Name => id;
    }

    // Mended: the order a tick chart's priorities dialog reports applies (its trade-count items were missing from the
    // renderer's items, and the items were looked up by their long name, not the priority id the dialog reports: a null
    // reference); an intraday chart lists the day high beside the other day items.
    [Fact]
    public void A_tick_charts_item_order_applies_and_an_intraday_chart_lists_the_day_high() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, _) = LoadedChartItems("CHI6");
        var lists = (System.Collections.IDictionary)typeof(InfoWindowRenderer).GetField("itemsByShowingType", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(chart.InfoWindowRenderer)!;
        var ticks = (System.Collections.IList)lists[InfoWindowShowingType.TicksAbsoluteChart]!;
        var total = ticks.Cast<IVisualPriority>().Single(i => i.GetType().Name == "TotalTradesCountItem");

        try { typeof(InfoWindowRenderer).GetMethod("ApplyVisualPriorities", BindingFlags.Instance | BindingFlags.NonPublic)!.Invoke(chart.InfoWindowRenderer, [new List<IVisualPriority> { new Priority(total.Id, -1) }]); }
        catch (TargetInvocationException e) { throw e.InnerException!; }

        Assert.Same(total, ticks[0]);
        Assert.Contains(((System.Collections.IList)lists[InfoWindowShowingType.IntradayAbsoluteChart]!).Cast<object>(), i => i.GetType().Name == "DayHighItem");
    });

    // The info window attached to the cursor stands beside the last mouse position, left of it near the right edge.
    [Fact]
    public void The_cursor_attached_info_window_stands_beside_the_mouse() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, _) = LoadedChartItems("CHI3");
        var manager = New("TradingPlatform.PresentationLayer.Renderers.Chart.Cluster.ClusterInfoWindowManager", chart.MainWindow);
        var place = Plugins.GetType("난.IInfoWindowPlacement", true)!.GetMethod("낿")!;
        var client = chart.MainWindow.ClientRectangle;

        Set(manager, "LastMouseMove", new Point(client.Left + 100, client.Top + 100));
        var args = new object[] { new Rectangle(0, 0, 120, 60), InfoWindowDockingType.Top, Rectangle.Empty, Rectangle.Empty };
        Assert.Equal(InfoWindowDockingType.None, place.Invoke(manager, args));
        Assert.Equal(new Point(client.Left + 115, client.Top + 115), ((Rectangle)args[0]).Location);

        Set(manager, "LastMouseMove", new Point(client.Right - 20, client.Top + 100));
        place.Invoke(manager, args);
        Assert.Equal(client.Right - 20 - 15 - 120, ((Rectangle)args[0]).X);
    });

    private static T Field<T>(object target, string name) => (T)target.GetType().GetField(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)!.GetValue(target)!;

    // A trade's marker stands at the trade's bar and price when that bar is on the chart: drawn there (listed among the
    // bar's buy markers) and hit by a click on it; a trade before the first bar is not drawn.
    [Fact]
    public void A_trade_marker_is_drawn_at_its_bar_and_hit_there() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, _) = LoadedChartItems("CHI4");
        var series = chart.MainCashItemSeries;
        series.CacheScreenData(0, series.Count - 1, chart.Instrument);
        long time = 0, end = 0;
        series.GetTime(series.Count - 2, ref time, ref end);
        Trade NewTrade(string id, long ticks)
        {
            var trade = (Trade)System.Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(typeof(Trade));
            foreach (var (name, value) in new (string, object)[] { ("Id", id), ("Side", Side.Buy), ("Price", 100.5), ("Quantity", 2.0), ("DateTime", new DateTime(ticks, DateTimeKind.Utc)), ("Symbol", chart.Instrument) })
                Set(trade, name, value);
            return trade;
        }
        var viewType = Plugins.GetType("BlockTrades.BlockTradeMarkerView", true)!;
        var markersType = typeof(Dictionary<,>).MakeGenericType(typeof(int), typeof(List<>).MakeGenericType(viewType));
        var buys = (System.Collections.IDictionary)Activator.CreateInstance(markersType)!;
        // the markers' look: the overlay's trades style (ChartTradingToolsDrawableItem, the view's 냣낰)
        var style = Field<object>(chart.EvnorixChartTradingToolsRenderer, "userTradeTradingToolStyle");
        Call(style, "OnThemeChanged");
        object Marker(Trade trade) => New("BlockTrades.BlockTradeMarkerView", trade, buys, Activator.CreateInstance(markersType)!, chart.EvnorixChartTradingToolsRenderer, style);
        var marker = Marker(NewTrade("T1", time));
        var early = Marker(NewTrade("T0", time - TimeSpan.FromDays(30).Ticks));
        chart.EvnorixChartTradingToolsRenderer.ShowTrades = true;
        using var bitmap = new Bitmap(900, 400);
        using var g = Graphics.FromImage(bitmap);
        foreach (var view in new[] { marker, early })
        {
            Call(view, "UpdateScreenPoints", chart.MainWindow, series);
            Call(view, "Draw", g, chart.MainWindow, new ChartRendererDrawingAdvancedParams { EvnorixChart = chart });
        }

        int x = Field<int>(marker, "screenX"), y = Field<int>(marker, "screenY");
        Assert.Equal((int)chart.MainWindow.PointsConverter.GetScreenY(100.5), y);
        Assert.True(Field<bool>(marker, "isDrawn"));
        Assert.Same(marker, ((System.Collections.IList)buys.Values.Cast<object>().Single())[0]);
        Assert.True((bool)Call(marker, "IsSelectCheck", x - 2, y + 2, chart.MainWindow.ClientRectangle));
        Assert.False((bool)Call(marker, "IsSelectCheck", x + 40, y + 2, chart.MainWindow.ClientRectangle));
        Assert.False(Field<bool>(early, "isDrawn"));
    });

    // The chart ruler's rows are the info window items of Plugins/ChartTools: a row takes its value from the measured span
    // (the price delta, in the symbol's format); a row that cannot measure shows the fallback text.
    [Fact]
    public void A_ruler_row_shows_the_measured_price_delta() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, _) = LoadedChartItems("CHI5");
        var row = New("냣.PriceDeltaDistance", New("냣.RulerDefinition"));
        var data = New("너.MeasureData");
        Set(data, "Symbol", chart.Instrument);
        Set(data, "PriceDelta", 1.25);

        Call(row, "Update", data);
        Assert.Equal(chart.Instrument.FormatPrice(1.25).Length, Get<int>(row, "ValueLength"));
        Call(row, "Update", New("너.MeasureData"));
        Assert.Equal(((string)Plugins.GetType("g.qf", true)!.GetMethod("낒낤")!.Invoke(null, null)!).Length, Get<int>(row, "ValueLength"));
    });

    // The info window's close column shows the bar's close, the series' close slot that the change column reads too.
    [Fact]
    public void The_close_column_shows_the_bars_close() => ChartPanelClassTests.Branded(() =>
    {
        var (chart, _) = LoadedChartItems("CHI6");
        var close = New("ChartInfo.CloseValue", chart);

        Call(close, "UpdateValue", new InfoWindowData { BarIndex = 1 });

        Assert.Equal(chart.Instrument.FormatPrice(chart.MainCashItemSeries.GetValue(1, (int)PriceType.Close)), Get<string>(close, "FormattedValue"));
    });

    /// <summary>The host's template store (037's SettingsManager keeps them in files): templates by type, group and name.</summary>
    public class TemplateStore : DispatchProxy
    {
        public static readonly Dictionary<(TemplateType, string, string), IList<SettingItem>> Templates = new();

        /// <summary>The count of a group's templates, read under the store's lock (the manager saves on its own thread).</summary>
        public static int Count(string group)
        {
            lock (Templates)
                return Templates.Count(t => t.Key.Item2 == group);
        }

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            lock (Templates)
                switch (targetMethod.Name)
                {
                    case nameof(ISettingsProvider.CreateTemplate):
                        Templates[((TemplateType)args[0], (string)args[1], (string)args[2])] = (IList<SettingItem>)args[3];
                        return true;
                    case nameof(ISettingsProvider.RemoveTemplate):
                        return Templates.Remove(((TemplateType)args[0], (string)args[1], (string)args[2]));
                    case nameof(ISettingsProvider.GetTemplates):
                        return Templates.Where(t => t.Key.Item1 == (TemplateType)args[0] && t.Key.Item2 == (string)args[1])
                            .Select(t => new SettingItemGroup(t.Key.Item3, t.Value)).ToList();
                }
            return targetMethod.ReturnType.IsValueType && targetMethod.ReturnType != typeof(void) ? Activator.CreateInstance(targetMethod.ReturnType) : null;
        }
    }

    public class StoringApplication : DispatchProxy
    {
        public IApplication Inner;
        private readonly ISettingsProvider settings = Create<ISettingsProvider, TemplateStore>();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name == "get_Settings")
                return this.settings;
            try { return targetMethod.Invoke(this.Inner, args); }
            catch (TargetInvocationException e) { throw e.InnerException!; }
        }
    }

    // A chart template saved through the chart template manager is stored by the host; a (re)load gives it back, listed
    // in natural order ("T2" before "T10").
    [Fact]
    public void A_chart_template_saves_and_loads_again()
    {
        var inner = Headless.InstallApplication();
        var host = DispatchProxy.Create<IApplication, StoringApplication>();
        ((StoringApplication)(object)host).Inner = inner;
        var instance = typeof(Application).GetProperty(nameof(Application.Instance))!;
        instance.SetValue(null, host);
        try
        {
            var type = Plugins.GetType("냣.ChartTemplateManager", true)!;
            var manager = type.GetProperty("Instance", BindingFlags.Static | BindingFlags.NonPublic)!.GetValue(null)!;
            string group = (string)type.GetProperty("GroupName", BindingFlags.Instance | BindingFlags.NonPublic)!.GetValue(manager)!;
            foreach (var name in new[] { "T10", "T2" })
                Call(manager, "AddTemplate", New("Plugins.GroupTabItems.TemplateMenuItem", name, group, new List<SettingItem> { new SettingItemInteger("Bars", name.Length) }));
            for (int i = 0; i < 3000 && TemplateStore.Count(group) < 2; i++)
                Thread.Sleep(20);

            var fresh = Activator.CreateInstance(type, true)!; // a new session's manager: only the store has them
            Call(fresh, "TryLoadTemplates", true);
            IChartObjectTemplate[] loaded = Array.Empty<IChartObjectTemplate>();
            for (int i = 0; i < 3000 && loaded.Length < 2; i++, Thread.Sleep(20))
                loaded = ((Array)Call(fresh, "GetTemplates", group)).Cast<IChartObjectTemplate>().ToArray();

            Assert.Equal(new[] { "T2", "T10" }, loaded.Select(t => t.Name));
            Assert.Equal(3, ((SettingItemInteger)loaded[1].Settings.Single()).Value);
        }
        finally
        {
            instance.SetValue(null, inner);
        }
    }
}
