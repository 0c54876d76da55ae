using System.Drawing;
using System.Reflection;
using ChartPanel.PowerTrades;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace Panels.Tests;

/// <summary>The DOM surface chart (007) and the power trades table panel (046) on a test vendor's book.</summary>
public class DomSurfaceChartTests
{
    /// <summary>The chart's window as EnumerableHeadless, its rendering control 600x400 in size.</summary>
    public class SizedHeadless : VolumeAnalysisAndObjectManagerTests.EnumerableHeadless
    {
        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name == "get_Bounds" && targetMethod.ReturnType == typeof(Rectangle))
                return new Rectangle(0, 0, 600, 400);
            if (targetMethod.Name.StartsWith("Create") && targetMethod.ReturnType.IsInterface)
                return typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!
                    .MakeGenericMethod(targetMethod.ReturnType, typeof(SizedHeadless)).Invoke(null, null);
            return base.Invoke(targetMethod, args);
        }
    }

    /// <summary>The panel's value formatter (plain numbers).</summary>
    private sealed class PlainFormatter : IFormattedValueProvider
    {
        public event Action OnSettingsUpdated { add { } remove { } }
        public IList<SettingItem> Settings { get; set; } = new List<SettingItem>();
        public string FormatValue(double value) => value.ToString(System.Globalization.CultureInfo.InvariantCulture);
        public string FormatQuantity(double quantity, Symbol symbol, bool isLots) => this.FormatValue(quantity);
        public IList<SettingItem> GetSettings(int separatorSortIndex) => new List<SettingItem>();
    }

    private static DomSurfaceChart NewChart()
    {
        var application = Headless.InstallApplication();
        // as VolumeAnalysisAndObjectManagerTests makes a chart: an empty alerts list for its first making, fonts set
        var host = DispatchProxy.Create<IApplication, VolumeAnalysisAndObjectManagerTests.AlertsFreeApplication>();
        ((VolumeAnalysisAndObjectManagerTests.AlertsFreeApplication)(object)host).Inner = application;
        var instance = typeof(Application).GetProperty(nameof(Application.Instance))!;
        instance.SetValue(null, host);
        var fonts = Resources.Fonts ?? (Fonts)System.Runtime.CompilerServices.RuntimeHelpers.GetUninitializedObject(typeof(Fonts));
        foreach (var field in typeof(Fonts).GetFields(BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance))
            if (field.GetValue(fonts) == null && field.FieldType == typeof(Font))
                field.SetValue(fonts, new Font(FontFamily.GenericSansSerif, 9f));
            else if (field.GetValue(fonts) == null && field.FieldType == typeof(FontFamily))
                field.SetValue(fonts, FontFamily.GenericSansSerif);
        typeof(Resources).GetProperty(nameof(Resources.Fonts))!.SetValue(null, fonts);
        try
        {
            return new DomSurfaceChart(DispatchProxy.Create<INativeWindow, SizedHeadless>(), null, new PlainFormatter());
        }
        finally
        {
            instance.SetValue(null, application);
        }
    }

    private static Connection Connect(string name)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = name, VendorName = DomSurfaceTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        return connection;
    }

    // The chart takes the symbol's book: its history keeps the snapshots, and its book panel's provider holds the levels
    // with their running sizes and each side's share of the book at each depth.
    [Fact]
    public void Dom_surface_chart_keeps_the_books_history_and_its_cumulative_and_imbalance()
    {
        var connection = Connect("dom surface chart");
        try
        {
            var vendor = (DomSurfaceTestVendor)connection.Vendor;
            vendor.SendSymbol("DSC1");
            var symbol = connection.BusinessObjects.GetSymbol("DSC1");
            var chart = NewChart();
            chart.Model.Symbol = symbol;
            chart.RefreshChart();
            DomSurfaceHistoricalData history = null;
            for (int i = 0; i < 1200 && (history = chart.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData) == null; i++)
                Thread.Sleep(50);
            Assert.NotNull(history);

            var time = DateTime.UtcNow.AddHours(1);
            vendor.SendBook("DSC1", [(99.5, 3), (99, 7)], [(100.5, 4), (101, 9)]);
            history.OnTimerTick();
            vendor.SendQuote("DSC1", 99.5, 100.5, time);
            history.OnTimerTick();
            vendor.SendQuote("DSC1", 99.5, 100.5, time.AddSeconds(1));
            // the book panel recalculates on the chart's timer once its half-second quiet time has passed
            vendor.SendBook("DSC1", [(99.5, 3), (99, 7)], [(100.5, 4), (101, 9)]);
            Thread.Sleep(600);
            chart.TickAsync();

            Assert.Equal(2, history.Count);
            Assert.Equal([(99.5, 3.0), (99.0, 7.0)], ((DomSurfaceHistoryItem)history[0, SeekOriginHistory.Begin]).Bids.Select(b => (b.Price, b.Size)));

            var renderer = typeof(DomSurfaceChart).GetField("marketDepthDataRenderer", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(chart);
            var provider = (MarketDepthDataProvider)renderer!.GetType().GetField("_marketDepthDataProvider", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(renderer)!;
            var levels = provider.DataContainers.Select(c => (c.PriceType, c.Price, c.Size, c.Cumulative, Math.Round(c.Imbalance, 2))).ToArray();
            // by price, the bids from the far level in
            Assert.Equal([(PriceType.Bid, 99.0, 7.0, 10.0, 43.48), (PriceType.Bid, 99.5, 3.0, 3.0, 42.86),
                (PriceType.Ask, 100.5, 4.0, 4.0, 57.14), (PriceType.Ask, 101.0, 9.0, 13.0, 56.52)], levels);

            var errors = new List<Exception>();
            Action<ApplicationLoggerEvent> log = e => { if (e.Exception != null) lock (errors) errors.Add(e.Exception); };
            Core.Instance.Loggers.NewLog += log;
            chart.OnResize();
            using var bitmap = new Bitmap(600, 400);
            using var graphics = Graphics.FromImage(bitmap);
            typeof(DomSurfaceChart).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(chart, [graphics]);
            // it draws, and none of the DOM surface's renderers fails (the host's theme list is empty: the chart's own
            // background is not drawn here)
            int painted = 0;
            for (int x = 0; x < 600; x += 5) for (int y = 0; y < 400; y += 5) if (bitmap.GetPixel(x, y).A != 0) painted++;
            Core.Instance.Loggers.NewLog -= log;
            Assert.DoesNotContain(errors, e => e.StackTrace?.Contains("DomSurface") == true);
            Assert.True(painted > 0);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    /// <summary>A power trades zone as the chart's power trades renderer hands it on (values by member name).</summary>
    public class PowerTradeZone : DispatchProxy
    {
        public static readonly Dictionary<string, object> Values = new();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
            => Values.TryGetValue(targetMethod.Name, out var value) ? value
                : targetMethod.ReturnType.IsValueType ? Activator.CreateInstance(targetMethod.ReturnType) : null;
    }

    // The power trades table panel, opened through its PluginInfo and given the chart's settings as the chart panel does,
    // lists the zones the chart hands it and, while shown, the symbol's book with running sizes and imbalance.
    [Fact]
    public void Power_trades_table_panel_lists_zones_and_shows_the_book()
    {
        var connection = Connect("power trades table");
        try
        {
            var vendor = (DomSurfaceTestVendor)connection.Vendor;
            vendor.SendSymbol("PTT1");
            var chart = NewChart();
            var panel = TablePanelHost.Open<PowerTradesTablePanel>("PowerTradesTablePanel");
            panel.PowerTradesSettings = chart.PowerTradesSettingsManager;
            panel.MarketDepthSettings = chart.PowerTradesSettingsManager;
            panel.FormattedValueProvider = new PlainFormatter();
            panel.CurrentSymbol = connection.BusinessObjects.GetSymbol("PTT1");
            panel.RizeEvent("OnVisibilityChanged", true);

            var left = new DateTime(2026, 1, 5, 10, 0, 0, DateTimeKind.Utc);
            PowerTradeZone.Values["get_LeftTime"] = left;
            PowerTradeZone.Values["get_RightTime"] = left.AddSeconds(30);
            PowerTradeZone.Values["get_CumulativeVolume"] = 120.0;
            var zone = DispatchProxy.Create<TradingPlatform.BusinessLayer.PowerTrades.IPowerTradesHistoryItem, PowerTradeZone>();
            panel.RizeEvent("VolumeAreaAdded", new TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.PowerTradesArea(zone, "Buy imbalance", 0));
            vendor.SendBook("PTT1", [(99.5, 3), (99, 7)], [(100.5, 4), (101, 9)]);

            var flags = BindingFlags.NonPublic | BindingFlags.Instance;
            var trades = (TradingPlatform.PresentationLayer.Renderers.Table.Table)typeof(TablePlugin).GetField("table", flags)!.GetValue(panel)!;
            var row = Assert.Single(trades.RowsArray);
            Assert.Equal("Buy imbalance", row.cells[0].Value);
            Assert.Equal(120.0, row.cells[3].Value);

            var depth = (TradingPlatform.PresentationLayer.Renderers.Table.Table)typeof(PowerTradesTablePanel).GetField("marketDepthTable", flags)!.GetValue(panel)!;
            var levels = depth.RowsArray.Select(r => ((MarketDepthTableItem)r.item).Container)
                .Select(c => (c.PriceType, c.Price, c.Cumulative, Math.Round(c.Imbalance, 2))).OrderBy(l => l.Price).ToArray();
            Assert.Equal([(PriceType.Bid, 99.0, 10.0, 43.48), (PriceType.Bid, 99.5, 3.0, 42.86),
                (PriceType.Ask, 100.5, 4.0, 57.14), (PriceType.Ask, 101.0, 13.0, 56.52)], levels);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // The chart's quick settings screen, opened through its PluginInfo on the chart's settings and model: its custom
    // step box puts the shown step (1 while the chart has none) on the chart, and its settings button asks the chart panel
    // for the settings screen.
    [Fact]
    public void Quick_settings_screen_sets_the_charts_custom_step_and_asks_for_the_settings_screen()
    {
        var chart = NewChart();
        int asked = 0;
        var screen = PanelTests.Open<ChartPanel.AdditionalScreens.OrderFlowSurfaceScreen.DomSurfaceQuickSettingsScreen>("DomSurfaceQuickSettingsScreen", new PluginParameters
        {
            { "PARAMETER", new DomSurfaceSettings() },
            { "PARAMETER2", (Action<string, ICustomizable>)((group, settings) => asked++) },
            { "PARAMETER3", chart.Model },
        });
        var browser = (Headless)(object)screen.Window.Browser;
        Assert.False(chart.Model.UseCustomTickSize);

        Headless.Raise(screen.Window.Browser, browser.Handlers.Keys.Single(k => k.Id.StartsWith("autocustomstep") && k.Event == "change").Id, "change", true);
        Headless.Raise(screen.Window.Browser, browser.Handlers.Keys.First(k => k.Id.StartsWith("settings")).Id);

        Assert.True(chart.Model.UseCustomTickSize);
        Assert.Equal(1, chart.Model.CustomTickSize);
        Assert.Equal(1, asked);
    }

    // At one pixel a column the volume strip sums the snapshots of each five base intervals into one bar, drawn in the
    // column of the group's oldest snapshot; the oldest group on screen (the first quote with the trades after it) too.
    [Fact]
    public void Volume_bars_stand_in_the_columns_of_their_groups()
    {
        var connection = Connect("dom surface volume");
        try
        {
            var vendor = (DomSurfaceTestVendor)connection.Vendor;
            vendor.SendSymbol("DSV1");
            var symbol = connection.BusinessObjects.GetSymbol("DSV1");
            var chart = NewChart();
            chart.Model.Symbol = symbol;
            chart.RefreshChart();
            DomSurfaceHistoricalData history = null;
            for (int i = 0; i < 1200 && (history = chart.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData) == null; i++)
                Thread.Sleep(50);
            Assert.NotNull(history);

            var time = DateTime.UtcNow.AddHours(1);
            vendor.SendQuote("DSV1", 99.5, 100.5, time);
            for (int i = 1; i <= 40; i++)
                vendor.SendTrade("DSV1", 100, 1 + i % 4, time.AddSeconds(i));
            // added as the DOM surface panel adds it
            var volume = new DomSurfaceVolumeRenderer();
            chart.MainWindow.Renderers.Add(volume);
            var color = Color.FromArgb(255, 10, 250, 10);
            volume.Settings = [new SettingItemBoolean("Visible", true), new SettingItemColor("BarsColorUp", color), new SettingItemColor("BarsColorDown", color)];

            chart.OnResize();
            chart.MainWindow.CheckAndSetXScale(1);
            using var bitmap = new Bitmap(600, 400);
            using (var graphics = Graphics.FromImage(bitmap))
                typeof(DomSurfaceChart).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(chart, [graphics]);

            // the columns as the chart lays them out: the newest screen item's column ends at the window's right edge;
            // a bar is four pixels wide (five columns less one)
            var client = chart.MainWindow.ClientRectangle;
            var screen = chart.MainCashItemSeries.ChartScreenData;
            Assert.Equal(1, chart.MainWindow.XScale);
            var expected = Enumerable.Range(0, screen.Count).Where(i => screen[i].HistoryItem is DomSurfaceHistoryItem)
                .GroupBy(i => screen[i].BaseIntervalIndex / 5)
                .Where(g => g.Sum(i => ((DomSurfaceHistoryItem)screen[i].HistoryItem).LastSize) > 0)
                .SelectMany(g => Enumerable.Range(client.Right - (screen.Count - g.Min()), 4)).Where(x => x >= client.Left && x < client.Right).Order();
            var drawn = Enumerable.Range(client.Left, client.Width).Where(x => Enumerable.Range(client.Top, client.Height).Any(y => bitmap.GetPixel(x, y) is var p && p.G > 240 && p.R < 20 && p.B < 20));
            Assert.Equal(expected, drawn);
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
