using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

/// <summary>The chart panels' market: minute bars (or bars of the requested period) for any range; each request's
/// aggregation is kept.</summary>
public class ChartPanelTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels chart vendor";
    public static readonly List<(string SymbolId, HistoryAggregation Aggregation)> Requests = new();

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        lock (Requests)
            Requests.Add((request.SymbolId, request.Aggregation));
        var to = request.ToTime == default || request.ToTime > DateTime.UtcNow ? DateTime.UtcNow : request.ToTime;
        if (request.Aggregation is HistoryAggregationTick)
            return Enumerable.Range(1, 50).Select(i => (IHistoryItem)new HistoryItemLast { TicksLeft = to.AddSeconds(-i).Ticks, Price = 100 + i * 0.01, Volume = 1 }).Reverse().ToList();
        long step = ((request.Aggregation as HistoryAggregationTime)?.Period ?? Period.MIN1).Duration.Ticks;
        var from = request.FromTime < to.AddDays(-3) ? to.AddDays(-3) : request.FromTime;
        var bars = new List<IHistoryItem>();
        for (long n = from.Ticks / step + 1; n * step < to.Ticks; n++)
            bars.Add(new HistoryItemBar { TicksLeft = n * step, Open = 100, High = 101, Low = 99, Close = 100 + n % 7 * 0.1, Volume = 1 });
        return bars;
    }

    public static Symbol Symbol(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == VENDOR_NAME);
        if (connection == null)
        {
            connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
            { Name = "chart", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
            connection.Connect();
        }
        ((ChartPanelTestVendor)connection.Vendor).PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, HistoryType = HistoryType.Last });
        return connection.BusinessObjects.GetSymbol(id);
    }
}

// 046's ChartPanel class, opened as the host opens it on a headless window.
public class ChartPanelClassTests
{
    /// <summary>Forwards to the installed host; its branding names the application (the chart's styles read it).</summary>
    public class BrandedApplication : DispatchProxy
    {
        public IApplication Inner;

        public class Branding : DispatchProxy
        {
            protected override object Invoke(MethodInfo targetMethod, object[] args)
                => targetMethod.ReturnType == typeof(string) ? "Panels tests" : null;
        }

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name == "get_BrandingInformation")
                return DispatchProxy.Create<IBrandingInformation, Branding>();
            try { return targetMethod.Invoke(this.Inner, args); }
            catch (TargetInvocationException e) { throw e.InnerException!; }
        }
    }

    /// <summary>Runs the test with the branded host installed, then puts the host back.</summary>
    internal static void Branded(Action test)
    {
        var inner = Headless.InstallApplication();
        var host = DispatchProxy.Create<IApplication, BrandedApplication>();
        ((BrandedApplication)(object)host).Inner = inner;
        var instance = typeof(Application).GetProperty(nameof(Application.Instance))!;
        instance.SetValue(null, host);
        try { test(); }
        finally { instance.SetValue(null, inner); }
    }

    internal static T OpenChart<T>(string name, Symbol symbol) where T : Plugin
    {
        // a first chart made as the volume-analysis tests make it: the fonts, the host's empty alerts list
        var application = Application.Instance;
        typeof(VolumeAnalysisAndObjectManagerTests).GetMethod("NewChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, null);
        typeof(Application).GetProperty(nameof(Application.Instance))!.SetValue(null, application);
        var panel = Assert.IsType<T>(PanelTests.FindPanels()[name].CreatePlugin());
        panel.Window = DispatchProxy.Create<INativeWindow, VolumeAnalysisAndObjectManagerTests.EnumerableHeadless>();
        panel.Initialize();
        panel.Populate(new PluginParameters { { PluginSettingsPredefinedKeys.SymbolParameter, symbol } });
        return panel;
    }

    internal static ChartCashItemSeries Loaded(Chart chart, Func<ChartCashItemSeries, bool> done)
    {
        for (int i = 0; i < 1200; i++)
        {
            if (chart.MainCashItemSeries is { } series && done(series))
                return series;
            Thread.Sleep(50);
        }
        throw new TimeoutException($"history not shown: requests {ChartPanelTestVendor.Requests.Count}, symbol {chart.Model.Symbol}, series {chart.MainCashItemSeries}, count {chart.MainCashItemSeries?.HistoricalDataCount}, range {chart.Model.Range?.From}..{chart.Model.Range?.To} agg {chart.Model.Aggregation}");
    }

    // The panel opens through its PluginInfo on a symbol of the test vendor: its chart loads the symbol's minute bars.
    [Fact]
    public void The_chart_panel_shows_the_symbols_history_bars() => Branded(() =>
    {
        var symbol = ChartPanelTestVendor.Symbol("CHP1");
        var panel = OpenChart<ChartPanel.ChartPanel>("ChartPanel", symbol);
        var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");

        var series = Loaded(chart, s => s.HistoricalDataCount > 0);

        Assert.Same(symbol, panel.CurrentSymbol);
        Assert.Equal(Period.MIN1, panel.CurrentHistoryAggregation.GetPeriod);
        Assert.Equal(100, series.CashItem[0, PriceType.Open]);
    });

    // The toolbar's time frame button opens the time frame screen on the chart's aggregation; picking "Tick" there and
    // applying reloads the chart's history as ticks.
    [Fact]
    public void Applying_another_time_frame_in_the_time_frame_screen_reloads_the_history() => Branded(() =>
    {
        var symbol = ChartPanelTestVendor.Symbol("CHP2");
        var panel = OpenChart<ChartPanel.ChartPanel>("ChartPanel", symbol);
        var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");
        Loaded(chart, s => s.HistoricalDataCount > 0);

        var open = CustomSessionsManagerTests.Opened(() => typeof(ChartPanel.ChartPanel).GetMethod("TfController_Click", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, new object[] { null }));
        Assert.Equal("TimeFrameScreen", open.Name);
        var screen = PanelTests.Open<ChartPanel.AdditionalScreens.TimeFrameScreen>(open.Name, open.Parameters);
        var types = CustomSessionsManagerTests.Get<TradingPlatform.PresentationLayer.Plugins.ViewControllers.DropDownViewController>(screen, "typeController");
        Assert.Equal("Time", types.SelectedItem.Title);
        types.Items.Single(i => i.Title == "Tick").Action();
        Headless.Raise(screen.Window.Browser, "applytext");

        Assert.IsType<HistoryAggregationTick>(panel.CurrentHistoryAggregation);
        Loaded(chart, s => s.CashItem?.historicalData?.Aggregation is HistoryAggregationTick && s.HistoricalDataCount > 0);
        lock (ChartPanelTestVendor.Requests)
            Assert.Contains(ChartPanelTestVendor.Requests, r => r.SymbolId == symbol.Id && r.Aggregation is HistoryAggregationTick);
    });

    // The time frame screen lists Renko (031 builds it; the core offered only tick and time); picked and applied, the
    // chart requests and shows the symbol's Renko history.
    [Fact]
    public void Renko_picked_in_the_time_frame_screen_loads_renko_bars() => Branded(() =>
    {
        var symbol = ChartPanelTestVendor.Symbol("CHP6");
        var panel = OpenChart<ChartPanel.ChartPanel>("ChartPanel", symbol);
        var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");
        Loaded(chart, s => s.HistoricalDataCount > 0);

        var open = CustomSessionsManagerTests.Opened(() => typeof(ChartPanel.ChartPanel).GetMethod("TfController_Click", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, new object[] { null }));
        var screen = PanelTests.Open<ChartPanel.AdditionalScreens.TimeFrameScreen>(open.Name, open.Parameters);
        var types = CustomSessionsManagerTests.Get<TradingPlatform.PresentationLayer.Plugins.ViewControllers.DropDownViewController>(screen, "typeController");
        types.Items.Single(i => i.Title == "Renko").Action();
        Headless.Raise(screen.Window.Browser, "applytext");

        Assert.IsType<HistoryAggregationRenko>(panel.CurrentHistoryAggregation);
        Loaded(chart, s => s.CashItem?.historicalData?.Aggregation is HistoryAggregationRenko && s.HistoricalDataCount > 0);
        lock (ChartPanelTestVendor.Requests)
            Assert.Contains(ChartPanelTestVendor.Requests, r => r.SymbolId == symbol.Id && r.Aggregation is HistoryAggregationRenko { BrickSize: 10 });
    });

    // The TPO chart panel (a ChartPanel on 007's TPO chart) opens the same way and its chart loads the symbol's history.
    [Fact]
    public void The_TPO_chart_panel_shows_the_symbols_history() => Branded(() =>
    {
        var symbol = ChartPanelTestVendor.Symbol("TPO1");
        var panel = OpenChart<TPOChartPanel.TPOChartPanel>("TPOChartPanel", symbol);

        Loaded(panel.TPOChart, s => s.HistoricalDataCount > 0);

        Assert.Same(symbol, panel.TPOChart.Model.Symbol);
        lock (ChartPanelTestVendor.Requests)
            Assert.Contains(ChartPanelTestVendor.Requests, r => r.SymbolId == symbol.Id);
    });

    // Another symbol picked on an open chart: the old symbol's chart settings are kept in the per-symbol cache and the
    // chart loads the new symbol's bars (the cache was never made, so the change failed before the chart was told).
    [Fact]
    public void Changing_the_symbol_of_an_open_chart_loads_the_new_symbols_bars() => Branded(() =>
    {
        var first = ChartPanelTestVendor.Symbol("CHP3");
        var second = ChartPanelTestVendor.Symbol("CHP4");
        var panel = OpenChart<ChartPanel.ChartPanel>("ChartPanel", first);
        var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");
        Loaded(chart, s => s.HistoricalDataCount > 0);

        panel.CurrentSymbol = second;

        Assert.Same(second, chart.Model.Symbol);
        Loaded(chart, s => s.CashItem?.historicalData?.Symbol == second && s.HistoricalDataCount > 0);
    });

    // A favourite time frame (5-minute bars, as the host restores the screen's favourites) clicked in the time frame
    // screen and applied reloads the chart with 5-minute bars (the time aggregation had no period setting, so every
    // restored favourite or chart came back as 1 minute).
    [Fact]
    public void A_favourite_five_minute_time_frame_applied_in_the_screen_reloads_five_minute_bars() => Branded(() =>
    {
        var before = ChartPanel.AdditionalScreens.TimeFrameScreen.GeneralSettings;
        try
        {
            ChartPanel.AdditionalScreens.TimeFrameScreen.GeneralSettings = new List<SettingItem>
            {
                new SettingItemBoolean("ShowSettings", true),
                new SettingItemGroup(nameof(HistoryAggregationTime), new List<SettingItem>
                {
                    new SettingItemPeriod("Period", Period.MIN5),
                    new SettingItemRangeSelector("DefaultRange", new DateTimeRange(new Period(BasePeriod.Day, 3))),
                }),
            };
            var symbol = ChartPanelTestVendor.Symbol("CHP5");
            var panel = OpenChart<ChartPanel.ChartPanel>("ChartPanel", symbol);
            var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");
            Loaded(chart, s => s.HistoricalDataCount > 0);

            var open = CustomSessionsManagerTests.Opened(() => typeof(ChartPanel.ChartPanel).GetMethod("TfController_Click", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(panel, new object[] { null }));
            var screen = PanelTests.Open<ChartPanel.AdditionalScreens.TimeFrameScreen>(open.Name, open.Parameters);
            var favourite = ((Headless)(object)screen.Window.Browser).Handlers.Keys.Single(k => k.Event == "onclick");
            Headless.Raise(screen.Window.Browser, favourite.Id, "onclick");
            Headless.Raise(screen.Window.Browser, "applytext");

            Assert.Equal(Period.MIN5, panel.CurrentHistoryAggregation.GetPeriod);
            Loaded(chart, s => s.CashItem?.historicalData?.Aggregation?.GetPeriod == Period.MIN5 && s.HistoricalDataCount > 0);
            lock (ChartPanelTestVendor.Requests)
                Assert.Contains(ChartPanelTestVendor.Requests, r => r.SymbolId == symbol.Id && r.Aggregation.GetPeriod == Period.MIN5);
        }
        finally
        {
            ChartPanel.AdditionalScreens.TimeFrameScreen.GeneralSettings = before;
        }
    });
    // A custom hotkey that applies a drawing tool (made by 007's CustomHotkeysContainer for a tool): pressed on an open
    // chart panel, it starts drawing its tool on the panel's chart. (Saving it is not tested: the hotkeys' XML element names are
    // hidden strings, markers that are no valid XML names.)
    [Fact]
    public void A_drawing_tool_custom_hotkey_starts_its_tool_on_the_chart() => Branded(() =>
    {
        var panel = OpenChart<ChartPanel.ChartPanel>("ChartPanel", ChartPanelTestVendor.Symbol("CHK1"));
        var chart = CustomSessionsManagerTests.Get<Chart>(panel, "chart");
        Loaded(chart, s => s.HistoricalDataCount > 0);

        var hotkey = TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.CustomHotkeysContainer.CreateDrawingToolHotkey(
            TradingPlatform.BusinessLayer.Chart.DrawingType.Rectangle, null, NativeKey.R, NativeModifierKeys.Alt);

        Assert.True(TradingPlatform.PresentationLayer.Plugins.Hotkeys.HotkeysExtensions.TryExecuteHotkey(new[] { hotkey }, panel,
            new NativeKeyEventArgs(NativeKey.R, NativeModifierKeys.Alt)));
        Assert.Equal(TradingPlatform.BusinessLayer.Chart.DrawingType.Rectangle, chart.NewToolStrategy.CurrentTool?.Type);
    });
}
