using PriceActionPlugin;
using PriceActionPlugin.AdditionalScreens;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>The price action screen's market: one exchange, and bars of any period and range whose closes swing
/// around 100 (two waves), so pivots cluster into zones that later bars cross.</summary>
public class PriceActionTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels price action vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageExchange> GetExchanges(CancellationToken token)
        => new List<MessageExchange> { new() { Id = "PAX", ExchangeName = "PAX" } };

    private static double CloseAt(long n) => 100 + 6 * Math.Sin(n * 0.7) + 3 * Math.Sin(n * 1.9);

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        long step = ((request.Aggregation as HistoryAggregationTime)?.Period ?? Period.DAY1).Duration.Ticks;
        var to = request.ToTime == default ? DateTime.UtcNow : request.ToTime;
        var from = request.FromTime < to.AddYears(-10) ? to.AddYears(-10) : request.FromTime;
        var bars = new List<IHistoryItem>();
        for (long n = from.Ticks / step + 1; n * step < to.Ticks; n++)
        {
            double open = CloseAt(n - 1), close = CloseAt(n);
            bars.Add(new HistoryItemBar { TicksLeft = n * step, Open = open, Close = close, High = Math.Max(open, close) + 0.5, Low = Math.Min(open, close) - 0.5, Volume = 1 });
        }
        return bars;
    }

    public static Symbol Symbol(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == VENDOR_NAME);
        if (connection == null)
        {
            connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
            { Name = "price action", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
            connection.Connect();
        }
        ((PriceActionTestVendor)connection.Vendor).PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, HistoryType = HistoryType.Last, ExchangeId = "PAX" });
        return connection.BusinessObjects.GetSymbol(id);
    }
}

public class PriceActionPanelTests
{
    /// <summary>The screen opened by the host, with a symbol picked in the lookup and a pattern (short history) added
    /// through the add-pattern screen, scans on start and lists the pattern found in the symbol's history.</summary>
    [Fact]
    public void A_scan_lists_the_pattern_found_in_the_symbols_history()
    {
        var symbol = PriceActionTestVendor.Symbol("PA1");
        var panel = TablePanelHost.Open<PriceActionPlugin.PriceActionPlugin>("PriceActionPlugin");
        var browser = panel.Window.Browser;

        var lookup = CustomSessionsManagerTests.Opened(() => Headless.Raise(browser, "addSymbolstext"));
        Assert.Equal("SymbolsLookupPlugin", lookup.Name);
        ((Action<IList<Symbol>>)lookup.Parameters.GetParam("CALLBACK"))(new List<Symbol> { symbol });

        var add = CustomSessionsManagerTests.Opened(() => Headless.Raise(browser, "addPatterntext"));
        Assert.Equal("AddPatternScreen", add.Name);
        var screen = PanelTests.Open<AddPatternScreen>("AddPatternScreen", add.Parameters);
        var pattern = CustomSessionsManagerTests.Get<AbstractPattern>(screen, "pattern");
        // the screen's settings as the user edits them: 60 daily bars replayed, zones over 30 bars (the 24-bar ATR needs as many)
        pattern.Settings = new List<SettingItem> { new SettingItemInteger("HistoryDepth", 60), new SettingItemInteger("History Depth", 30) };
        Headless.Raise(screen.Window.Browser, "applytext");

        Headless.Raise(browser, "starttext");
        var searcher = CustomSessionsManagerTests.Get<object>(CustomSessionsManagerTests.Get<object>(panel, "PriceActionController"), "patternSearcher");
        var deadline = DateTime.UtcNow.AddSeconds(60);
        while ((bool)searcher.GetType().GetProperty("IsWorking")!.GetValue(searcher)! && DateTime.UtcNow < deadline)
            Thread.Sleep(50);

        var table = CustomSessionsManagerTests.Get<TradingPlatform.PresentationLayer.Renderers.Table.Table>(panel, "table");
        var row = Assert.Single(table.RowsArray).item;
        Assert.Equal("PA1", row.GetCellValue(1).value);
        Assert.Equal("Price pivot zone", row.GetCellValue(3).value);
        Assert.NotEqual(default(DateTime), row.GetCellValue(4).value);
        Assert.Equal("Breakout", row.GetCellValue(6).value);
        Assert.Equal(30, row.GetCellValue(7).value);
        // mended: the stop/target distance was the ATR of the history's oldest bar, which has none yet (NaN), so no
        // replayed breakout ever reached its target and every probability was 0
        Assert.InRange((int)row.GetCellValue(9).value, 1, 100);
    }

    [Fact]
    public void Open_on_chart_from_the_tables_menu_with_no_row_selected_does_nothing()
    {
        var panel = TablePanelHost.Open<PriceActionPlugin.PriceActionPlugin>("PriceActionPlugin");
        var table = CustomSessionsManagerTests.Get<TradingPlatform.PresentationLayer.Renderers.Renderer>(panel, "table");
        var item = table.ContextMenuItems.Single(i => i.Text == "Open on chart");
        // mended: only the double-click checked for a selection; the menu item's First() threw on an empty one
        Assert.Null(Record.Exception(() => item.Action(item)));
    }
}
