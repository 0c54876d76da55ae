using System.Drawing;
using System.Reflection;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Panels.Tests;

/// <summary>
/// The VWAP tests' market: minute bars of the last two hours, and for a VWAP request the running VWAP of the typical
/// price from the request's first bar, restarted at its 60th bar (two ranges), its deviation 0.4. (The core passes a VWAP request
/// to the vendor; 031's VWAP processor ends the program at its guard here.)
/// </summary>
public class VwapTestVendor : Vendor
{
    public const string VENDOR_NAME = "VWAP chart vendor";

    public class VwapItem : HistoryItemBar, IVwapHistoryItem
    {
        public int RangeIndex { get; set; }
        public double Value { get; set; }
        public double STDCoefficient { get; set; }
        public double CumulativeVolume { get; set; }
        public double CumulativePriceMVolume { get; set; }
        public double MPDCoefficient { get; set; }
        public VwapDirection Direction { get; set; }
    }

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public static List<HistoryItemBar> Bars()
    {
        long step = TimeSpan.TicksPerMinute, last = DateTime.UtcNow.Ticks / step;
        return Enumerable.Range(0, 120).Select(i => new HistoryItemBar
        {
            TicksLeft = (last - 119 + i) * step, Open = 100, Close = 100 + i % 10 * 0.2, High = 101.5, Low = 99, Volume = 1 + i % 3,
        }).ToList();
    }

    public static List<VwapItem> Vwap(IEnumerable<HistoryItemBar> bars)
    {
        var result = new List<VwapItem>();
        double pv = 0, v = 0;
        foreach (var (bar, i) in bars.Select((b, i) => (b, i)))
        {
            if (i == 60)
                (pv, v) = (0, 0);
            pv += (bar.High + bar.Low + bar.Close) / 3 * bar.Volume;
            v += bar.Volume;
            result.Add(new VwapItem { TicksLeft = bar.TicksLeft, RangeIndex = i < 60 ? 0 : 1, Value = pv / v, CumulativeVolume = v, CumulativePriceMVolume = pv, STDCoefficient = 0.4, MPDCoefficient = 0.4,
                Direction = result.Count > 0 && pv / v < result[^1].Value ? VwapDirection.Down : VwapDirection.Up });
        }
        return result;
    }

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var bars = Bars();
        return request.Aggregation is HistoryAggregationVwap
            ? Vwap(bars.Where(b => b.TimeLeft >= request.FromTime)).Cast<IHistoryItem>().ToList()
            : bars.Cast<IHistoryItem>().ToList();
    }

    public static Symbol Symbol(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == VENDOR_NAME);
        if (connection == null)
        {
            connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo { Name = "vwap", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
            connection.Connect();
        }
        ((VwapTestVendor)connection.Vendor).PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, HistoryType = HistoryType.Last });
        return connection.BusinessObjects.GetSymbol(id);
    }
}

// 007's VWAP: the chart's VWAP renderer (line, bands, forward extensions) and the VWAP drawing on a headless chart.
public class VwapChartTests
{
    /// <summary>A headless window whose controls are 800 × 500 (the chart lays its bars out in its control's bounds).</summary>
    public class SizedHeadless : VolumeAnalysisAndObjectManagerTests.EnumerableHeadless
    {
        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name == "get_Bounds")
                return new Rectangle(0, 0, 800, 500);
            if (targetMethod.Name.StartsWith("Create") && targetMethod.ReturnType.IsInterface)
                return typeof(DispatchProxy).GetMethod(nameof(DispatchProxy.Create), 2, Type.EmptyTypes)!.MakeGenericMethod(targetMethod.ReturnType, typeof(SizedHeadless)).Invoke(null, null);
            return base.Invoke(targetMethod, args);
        }
    }

    internal static Chart OpenChart(Symbol symbol)
    {
        // made as the volume-analysis tests make it, then the branded host put back (the chart's styles read its name)
        var application = TradingPlatform.PresentationLayer.Plugins.Application.Instance;
        typeof(VolumeAnalysisAndObjectManagerTests).GetMethod("NewChart", BindingFlags.NonPublic | BindingFlags.Static)!.Invoke(null, null);
        typeof(TradingPlatform.PresentationLayer.Plugins.Application).GetProperty("Instance")!.SetValue(null, application);
        var chart = new Chart(DispatchProxy.Create<TradingPlatform.PresentationLayer.Plugins.INativeWindow, SizedHeadless>(), null, null);
        chart.Model.Aggregation = new HistoryAggregationTime(Period.MIN1);
        chart.Model.Symbol = symbol;
        chart.RefreshChart();
        Wait(() => chart.MainCashItemSeries?.HistoricalDataCount > 0);
        return chart;
    }

    private static void Wait(Func<bool> done)
    {
        for (int i = 0; i < 1200 && !done(); i++)
            Thread.Sleep(50);
        Assert.True(done());
    }

    private static object Field(object owner, string name) => owner.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(owner)!;

    private static bool Loaded(object loader) => (bool)loader.GetType().GetProperty("IsLoadedSuccessfully")!.GetValue(loader)!;

    /// <summary>The chart's VWAP renderer #1, switched on with its settings changed as the settings screen changes them.</summary>
    private static ChartVwapRenderer ShowVwap(Chart chart, Action<List<SettingItem>> edit)
    {
        var renderer = chart.VolumeAnalysisRenderersSet.VwapRenderer1;
        var items = ((IList<SettingItem>)renderer.Settings.Single().Value).ToList();
        edit(items);
        renderer.Settings = items;
        chart.VolumeAnalysisRenderersSet.VwapVisible1 = true;
        Wait(() => Loaded(Field(renderer, "vwapLoader")));
        return renderer;
    }

    private static void Set(List<SettingItem> items, string name, object value) => items.Single(i => i.Name == name).Value = value;

    private static LineOptions Line(Color color) => new() { Color = color, Width = 3, LineStyle = LineStyle.Solid, Enabled = true };

    /// <summary>Draws the chart and gives the rows (y) where pixels of the colour are.</summary>
    internal static List<int> Draw(Chart chart, Color color)
    {
        chart.OnResize();
        using var bitmap = new Bitmap(800, 500);
        using (var graphics = Graphics.FromImage(bitmap))
            typeof(ChartBase).GetMethod("DrawBitmap", BindingFlags.NonPublic | BindingFlags.Instance)!.Invoke(chart, [graphics]);
        var rows = new List<int>();
        for (int y = 0; y < bitmap.Height; y++)
            for (int x = 0; x < bitmap.Width; x++)
                if (bitmap.GetPixel(x, y) is var p && p.A > 200 && Math.Abs(p.R - color.R) < 30 && Math.Abs(p.G - color.G) < 30 && Math.Abs(p.B - color.B) < 30)
                {
                    rows.Add(y);
                    break;
                }
        return rows;
    }

    // The renderer loads the symbol's VWAP for the chart's bars and draws its line over them: the line's pen is on the
    // bitmap and the values it reports to the price scale are VWAP values of the bars.
    [Fact]
    public void Vwap_renderer_draws_the_symbols_vwap_line_over_the_bars() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart(VwapTestVendor.Symbol("VWP1"));
        var renderer = ShowVwap(chart, items => Set(items, "VWAPLineStyle", Line(Color.Red)));

        var rows = Draw(chart, Color.Red);

        Assert.NotEmpty(rows);
        var vwap = VwapTestVendor.Vwap(VwapTestVendor.Bars()).Select(v => v.Value).ToList();
        Assert.True(renderer.FindMinMax(out double min, out double max, chart.MainWindow));
        Assert.InRange(min, vwap.Min(), vwap.Max());
        Assert.InRange(max, min, vwap.Max());
    });

    // The first deviation band switched on in the renderer's settings is drawn around the line in its own colour, and
    // the price scale is given the band's extremes (wider than the line's).
    [Fact]
    public void Vwap_renderer_draws_a_switched_on_deviation_band_around_the_line() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart(VwapTestVendor.Symbol("VWP2"));
        var renderer = ShowVwap(chart, items =>
        {
            Set(items, "VWAPLineStyle", Line(Color.Red));
            Set(items, "{STD.PrefixEnabled}2", true);
            Set(items, "{STD.PrefixLineStyle}2", Line(Color.Blue));
        });

        var line = Draw(chart, Color.Red);
        var band = Draw(chart, Color.Blue);

        Assert.NotEmpty(band);
        Assert.True(band.Min() < line.Min() && band.Max() > line.Max());
        var vwap = VwapTestVendor.Vwap(VwapTestVendor.Bars());
        Assert.True(renderer.FindMinMax(out double min, out double max, chart.MainWindow));
        Assert.True(max > vwap.Max(v => v.Value) && min < vwap.Min(v => v.Value));
    });

    // The forward extension carries the last VWAP value of the finished range (the first hour) to the right of it, in
    // the extension's colour, at the height of that value on the line.
    [Fact]
    public void Vwap_forward_extension_carries_the_finished_ranges_last_value_to_the_right() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart(VwapTestVendor.Symbol("VWP3"));
        var renderer = ShowVwap(chart, items =>
        {
            Set(items, "VWAPLineStyle", Line(Color.Red));
            Set(items, "ShowForwardExtensions", true);
            Set(items, "ForwardVwapExtensionLine", Line(Color.Lime));
        });
        var extensions = Field(renderer, "vwapForwardExtensionDrawer");
        Wait(() => (bool)extensions.GetType().GetProperty("IsRecalculated")!.GetValue(extensions)!);

        var extension = Draw(chart, Color.Lime);

        Assert.NotEmpty(extension);
        double last = VwapTestVendor.Vwap(VwapTestVendor.Bars())[59].Value;
        Assert.InRange(chart.MainWindow.CoordinatesConverter.GetChartY(last), extension.Min() - 3, extension.Max() + 3);
    });

    // The VWAP drawing the volume-analysis bar creates (DrawingType.VWAP) is made by the tool factory and shown with its
    // view (no tool or view was made for it); when the chart's volume-analysis settings change, the set asks the view to
    // reload (it asked a stand-in's), and the view's next drawing loads the VWAP anchored at the drawing's bar.
    [Fact]
    public void Vwap_drawing_is_shown_and_reloads_its_vwap_from_its_anchor_bar() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart(VwapTestVendor.Symbol("VWP4"));
        var tool = DataCacheTool.Create(DrawingType.VWAP);
        Assert.Equal(DrawingType.CustomVWAP, tool.Type);
        tool.Symbol = chart.Model.Symbol;
        var anchor = chart.MainCashItemSeries.CashItem.historicalData[30, SeekOriginHistory.Begin];
        tool.Points[0][0] = anchor.TicksLeft + TimeSpan.TicksPerSecond * 30;
        tool.Points[0][1] = 100;
        // as its creation leaves it: the right point pinned to the last bar
        tool.Points[1][0] = chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End].TicksLeft;
        tool.Points[1][1] = 100;
        chart.Drawings.Add(tool);
        var view = Assert.Single(chart.ToolsRenderer.AllTools, v => v.dataCacheTool == tool);
        Assert.Equal("VwapToolView", view.GetType().Name);

        var settings = chart.VolumeAnalysisRenderersSet.GeneralSettings;
        settings.GetType().GetProperty("DeltaCalculationType")!.SetValue(settings, TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.DeltaCalculationTypeWithDefault.TickDirection);
        Draw(chart, Color.Red);

        var cache = tool.GetType().GetProperty("VwapDataCache", BindingFlags.NonPublic | BindingFlags.Instance)!.GetValue(tool)!;
        Wait(() => Loaded(cache));
        var vwap = (IVwapHistoryItem)((HistoricalData)cache.GetType().GetProperty("HistoricalData")!.GetValue(cache)!)[0, SeekOriginHistory.Begin];
        Assert.Equal(anchor.TicksLeft, vwap.TicksLeft);
        Assert.Equal((anchor[PriceType.High] + anchor[PriceType.Low] + anchor[PriceType.Close]) / 3, vwap.Value, 6);
    });

    /// <summary>Forwards to the installed host and keeps the sounds it is asked to play.</summary>
    public class SoundRecordingApplication : DispatchProxy
    {
        public TradingPlatform.PresentationLayer.Plugins.IApplication Inner;
        public readonly List<string> Sounds = new();

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            if (targetMethod.Name == "SendCommand" && args[0] is TradingPlatform.PresentationLayer.Plugins.ApplicationCommandPlaySound sound)
                lock (this.Sounds)
                    this.Sounds.Add(sound.SoundPath);
            try { return targetMethod.Invoke(this.Inner, args); }
            catch (TargetInvocationException e) { throw e.InnerException!; }
        }
    }

    // With the alert switched on, a new VWAP item whose line the last bar touches plays the alert's sound once (nothing
    // made the renderer's alerts, so they never played).
    [Fact]
    public void Vwap_alert_plays_once_when_the_last_bar_touches_the_line() => ChartPanelClassTests.Branded(() =>
    {
        var chart = OpenChart(VwapTestVendor.Symbol("VWP5"));
        var renderer = ShowVwap(chart, items =>
        {
            var alert = (SettingItemFile)items.Single(i => i.Name == "Settings_Alert");
            alert.Value = "/sounds/vwap.wav";
            alert.Checked = true;
        });
        var instance = typeof(TradingPlatform.PresentationLayer.Plugins.Application).GetProperty("Instance")!;
        var host = DispatchProxy.Create<TradingPlatform.PresentationLayer.Plugins.IApplication, SoundRecordingApplication>();
        var recorder = (SoundRecordingApplication)(object)host;
        recorder.Inner = (TradingPlatform.PresentationLayer.Plugins.IApplication)instance.GetValue(null)!;
        instance.SetValue(null, host);
        try
        {
            var vwap = (HistoricalData)Field(renderer, "vwapLoader").GetType().GetProperty("HistoricalData")!.GetValue(Field(renderer, "vwapLoader"))!;
            var last = (VwapTestVendor.VwapItem)vwap[0, SeekOriginHistory.End];
            var add = typeof(HistoricalData).GetMethod("AddNewItem", BindingFlags.NonPublic | BindingFlags.Instance)!;
            for (int i = 1; i <= 2; i++)
                add.Invoke(vwap, [new VwapTestVendor.VwapItem { TicksLeft = last.TicksLeft + i * TimeSpan.TicksPerMinute, RangeIndex = 1, Value = 100.2 }, false, null]);

            Assert.Equal(["/sounds/vwap.wav"], recorder.Sounds);
        }
        finally
        {
            instance.SetValue(null, recorder.Inner);
        }
    });
}
