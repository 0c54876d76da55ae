using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace Panels.Tests;

// 046's DOM surface and order flow surface panels: ChartPanels opened through their PluginInfo.
public class DomSurfacePanelTests
{
    private static (DomSurfaceTestVendor Vendor, Symbol Symbol) Market(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.Connected.FirstOrDefault(c => c.VendorName == DomSurfaceTestVendor.VENDOR_NAME);
        if (connection == null)
        {
            connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
            { Name = "dom surface panel", VendorName = DomSurfaceTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
            connection.Connect();
        }
        var vendor = (DomSurfaceTestVendor)connection.Vendor;
        vendor.SendSymbol(id);
        return (vendor, connection.BusinessObjects.GetSymbol(id));
    }

    // The DOM surface panel opens on a symbol with a book: its DomSurfaceChart takes the book, and the quotes after it
    // become snapshots kept in the surface's history, on the panel's own timer (that timer was never started: the
    // surface took in no book).
    [Fact]
    public void The_DOM_surface_panel_keeps_the_symbols_book_in_its_surface() => ChartPanelClassTests.Branded(() =>
    {
        var (vendor, symbol) = Market("DSP1");
        var panel = ChartPanelClassTests.OpenChart<ChartPanel.DOMSurfacePanel>("DomSurfacePanel", symbol);
        var chart = Assert.IsType<DomSurfaceChart>(panel.Chart);
        Assert.Same(symbol, chart.Model.Symbol);
        DomSurfaceHistoricalData history = null;
        for (int i = 0; i < 1200 && (history = chart.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData) == null; i++)
            Thread.Sleep(50);
        Assert.NotNull(history);

        var time = DateTime.UtcNow.AddHours(1);
        // the book is taken in on the panel's timer: quotes before it make snapshots of an empty book; the book is sent
        // again each round until a snapshot holds it (a loaded CI run saw a single early book never reach the surface)
        for (int i = 0; i < 1200 && (history.Count == 0 || ((DomSurfaceHistoryItem)history[0, SeekOriginHistory.End]).Bids?.Any() != true); i++)
        {
            vendor.SendBook("DSP1", [(99.5, 3), (99, 7)], [(100.5, 4), (101, 9)]);
            vendor.SendQuote("DSP1", 99.5, 100.5, time.AddSeconds(i));
            Thread.Sleep(50);
        }

        Assert.NotEqual(0, history.Count);
        Assert.Equal([(99.5, 3.0), (99.0, 7.0)], ((DomSurfaceHistoryItem)history[0, SeekOriginHistory.End]).Bids.Select(b => (b.Price, b.Size)));
    });

    // Closing a DOM surface panel keeps its chart settings for its symbol (the per-symbol cache was never made, so closing
    // the panel failed).
    [Fact]
    public void Closing_the_DOM_surface_panel_keeps_its_settings_for_the_symbol() => ChartPanelClassTests.Branded(() =>
    {
        var (_, symbol) = Market("DSP2");
        var panel = ChartPanelClassTests.OpenChart<ChartPanel.DOMSurfacePanel>("DomSurfacePanel", symbol);

        panel.Dispose();

        Assert.True(ChartPanel.DOMSurfacePanel.SettingsForSymbolCache.ContainsKey(symbol));
    });

    // The order flow surface panel opens on a symbol: its renderer sits in the chart and its chart loads the tick history.
    [Fact]
    public void The_order_flow_surface_panel_shows_the_symbols_ticks() => ChartPanelClassTests.Branded(() =>
    {
        Headless.Settings.TryAdd("AbbreviateVolumes", false); // the host's setting the panel reads
        var symbol = ChartPanelTestVendor.Symbol("OFS1");
        var panel = ChartPanelClassTests.OpenChart<ChartPanel.OrderFlowSurfacePanel>("OrderFlowSurfacePanel", symbol);

        var series = ChartPanelClassTests.Loaded(panel.Chart, s => s.HistoricalDataCount > 0);

        Assert.Contains(panel.orderFlowSurfaceRenderer, panel.Chart.MainWindow.Renderers);
        Assert.IsType<HistoryAggregationTick>(series.CashItem.historicalData.Aggregation);
        lock (ChartPanelTestVendor.Requests)
            Assert.Contains(ChartPanelTestVendor.Requests, r => r.SymbolId == symbol.Id && r.Aggregation is HistoryAggregationTick);
    });
}
