using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

/// <summary>Daily bars up to today: today's closes at 222, every older one at 111.</summary>
public class QuoteBoardTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels quote board vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var today = DateTime.UtcNow.Date;
        var bars = new List<IHistoryItem>();
        for (var t = request.FromTime.Date; t <= today; t = t.AddDays(1))
        {
            double price = t == today ? 222 : 111;
            bars.Add(new HistoryItemBar { TicksLeft = t.Ticks, Open = price, High = price, Low = price, Close = price, Volume = 1 });
        }
        return bars;
    }

    public static Symbol Symbol(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "quote board", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        ((QuoteBoardTestVendor)connection.Vendor).PushMessage(new MessageSymbol(id) { Name = id, TickSize = 1, HistoryType = HistoryType.Last });
        return connection.BusinessObjects.GetSymbol(id);
    }
}

public class QuoteBoardTests
{
    [Fact]
    public void Quote_board_makes_a_tile_for_each_symbol_passed_in()
    {
        var symbol = TestMarket.AddSymbol("QB", 101.5, 101.7);
        lock (Headless.Settings)
            Headless.Settings.TryAdd("AbbreviateVolumes", false);

        var panel = PanelTests.Open<QuoteBoardPanel.QuoteBoardPanel>("QuoteBoardPanel", new PluginParameters { { "PARAMETER", new List<Symbol> { symbol } } });

        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        string board = null;
        for (int i = 0; i < 1200 && board == null; i++, Thread.Sleep(50))
            lock (updates)
                board = updates.FirstOrDefault(u => u.Value?.StartsWith("CreateBoard(") == true).Value;
        Assert.Contains(symbol.Name, board);
    }

    /// <summary>Mended: a tile's values were taken from the oldest loaded bars instead of the newest.</summary>
    [Fact]
    public void A_tile_shows_the_newest_bars_values()
    {
        lock (Headless.Settings)
            Headless.Settings.TryAdd("AbbreviateVolumes", false);
        var symbol = QuoteBoardTestVendor.Symbol("QBD");

        var panel = PanelTests.Open<QuoteBoardPanel.QuoteBoardPanel>("QuoteBoardPanel", new PluginParameters { { "PARAMETER", new List<Symbol> { symbol } } });

        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        string values = null;
        for (int i = 0; i < 1200 && values == null; i++, Thread.Sleep(50))
            lock (updates)
                values = updates.FirstOrDefault(u => u.Value?.StartsWith("UpdateValuesBoard(") == true).Value;
        Assert.Contains("\"Value\":\"222\"", values);
        Assert.DoesNotContain("\"Value\":\"111\"", values);
    }
}
