using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace Panels.Tests;

/// <summary>A market for the DOM surface tests: it sends a symbol, its quotes, its trades and its book.</summary>
public class DomSurfaceTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels DOM surface test vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void SendSymbol(string id) => this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.5, HistoryType = HistoryType.BidAsk });

    public void SendQuote(string id, double bid, double ask, DateTime time) => this.PushMessage(new Quote(id, bid, 1, ask, 1, time));

    public void SendTrade(string id, double price, double size, DateTime time) => this.PushMessage(new Last(id, price, size, time));

    public void SendBook(string id, (double Price, double Size)[] bids, (double Price, double Size)[] asks)
    {
        var dom = new DOMQuote(id, DateTime.UtcNow);
        dom.Bids.AddRange(bids.Select((b, i) => new Level2Quote(QuotePriceType.Bid, id, "b" + i, b.Price, b.Size, DateTime.UtcNow)));
        dom.Asks.AddRange(asks.Select((a, i) => new Level2Quote(QuotePriceType.Ask, id, "a" + i, a.Price, a.Size, DateTime.UtcNow)));
        this.PushMessage(dom);
    }
}

public class DomSurfaceTests
{
    // The DOM surface's cash item makes the surface's history on a symbol; each quote after a book change (taken on the
    // surface's timer) becomes a snapshot of the book: its time, best prices and the size at each price.
    [Fact]
    public void The_surface_keeps_the_symbols_book_snapshots_as_its_history()
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "dom surface", VendorName = DomSurfaceTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        try
        {
            var vendor = (DomSurfaceTestVendor)connection.Vendor;
            vendor.SendSymbol("DS1");
            var cashItem = new DomSurfaceCashItem();
            cashItem.Reload(new HistoryRequestParameters { Symbol = connection.BusinessObjects.GetSymbol("DS1") });
            var history = Assert.IsType<DomSurfaceHistoricalData>(cashItem.historicalData);
            bool bookShown = false;
            cashItem.Level2DataInitialized += () => bookShown = true;

            // Times ahead of the clock: no gap snapshot is added between them.
            var time = DateTime.UtcNow.AddHours(1);
            vendor.SendBook("DS1", [(99.5, 3), (99, 7)], [(100.5, 4), (101, 9)]);
            history.OnTimerTick();
            vendor.SendQuote("DS1", 99.5, 100.5, time);
            vendor.SendBook("DS1", [(99.5, 1), (99, 7)], [(100, 2), (100.5, 4), (101, 9)]);
            history.OnTimerTick();
            vendor.SendQuote("DS1", 99.5, 100, time.AddSeconds(1));

            Assert.True(bookShown);
            Assert.Equal(2, history.Count);
            var first = (DomSurfaceHistoryItem)history[0, SeekOriginHistory.Begin];
            var second = (DomSurfaceHistoryItem)history[1, SeekOriginHistory.Begin];
            Assert.Equal(time.Ticks, first.TicksLeft);
            Assert.Equal([(99.5, 3.0), (99.0, 7.0)], first.Bids.Select(b => (b.Price, b.Size)));
            Assert.Equal([(100.5, 4.0), (101.0, 9.0)], first.Asks.Select(a => (a.Price, a.Size)));
            Assert.Equal(time.AddSeconds(1).Ticks, second.TicksLeft);
            Assert.Equal(100, second.Ask);
            Assert.Equal([(99.5, 1.0), (99.0, 7.0)], second.Bids.Select(b => (b.Price, b.Size)));
            Assert.Equal([(100.0, 2.0), (100.5, 4.0), (101.0, 9.0)], second.Asks.Select(a => (a.Price, a.Size)));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    // A stall of more than 100 ms after the last snapshot adds one gap snapshot (10 ticks later, same prices), not one
    // per timer tick.
    [Fact]
    public void A_stall_adds_one_gap_snapshot()
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "dom surface gap", VendorName = DomSurfaceTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        try
        {
            var vendor = (DomSurfaceTestVendor)connection.Vendor;
            vendor.SendSymbol("DS2");
            var cashItem = new DomSurfaceCashItem();
            cashItem.Reload(new HistoryRequestParameters { Symbol = connection.BusinessObjects.GetSymbol("DS2") });
            var history = (DomSurfaceHistoricalData)cashItem.historicalData;

            var time = DateTime.UtcNow.AddSeconds(-1);
            vendor.SendQuote("DS2", 10, 10.5, time);
            history.OnTimerTick();
            history.OnTimerTick();

            Assert.Equal(2, history.Count);
            var gap = (DomSurfaceHistoryItem)history[0];
            Assert.True(gap.Gap);
            Assert.Equal(time.Ticks + 10, gap.TicksLeft);
            Assert.Equal(10.5, gap.Ask);
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
