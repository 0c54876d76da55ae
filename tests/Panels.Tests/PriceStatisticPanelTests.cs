using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

/// <summary>A market whose symbols have trades in the last hour: at 10.00 a buy of 2 and a sell of 3, at 10.01 a buy of 5.</summary>
public class PriceStatisticTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels price statistic vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var t = DateTime.UtcNow.AddMinutes(-30);
        var trades = new List<IHistoryItem>
        {
            new HistoryItemLast { TicksLeft = t.Ticks, Price = 10.00, Volume = 2, AggressorFlag = AggressorFlag.Buy },
            new HistoryItemLast { TicksLeft = t.AddMinutes(1).Ticks, Price = 10.00, Volume = 3, AggressorFlag = AggressorFlag.Sell },
            new HistoryItemLast { TicksLeft = t.AddMinutes(2).Ticks, Price = 10.01, Volume = 5, AggressorFlag = AggressorFlag.Buy },
        };
        return trades.Where(i => i.TimeLeft >= request.FromTime && i.TimeLeft <= request.ToTime).ToList();
    }

    public static Symbol Symbol(string id)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = "price statistic " + id, VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        ((PriceStatisticTestVendor)connection.Vendor).PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, LotSize = 1, LotStep = 1, HistoryType = HistoryType.Last });
        return connection.BusinessObjects.GetSymbol(id);
    }
}

public class PriceStatisticPanelTests
{
    /// <summary>Opens the panel on the symbol and waits until its last hour's price levels are in the table.</summary>
    private static Dictionary<double, TradingPlatform.PresentationLayer.Renderers.Table.TableItem> Levels(string id, double filteredVolume = 0)
    {
        var symbol = PriceStatisticTestVendor.Symbol(id);
        var panel = TablePanelHost.Open<PriceStatisticPanel.PriceStatisticPanel>("PriceStatisticPanel");
        if (filteredVolume > 0)
            panel.Settings = new List<SettingItem> { new SettingItemDouble("FilteredVolume", filteredVolume) };
        panel.CurrentSymbol = symbol;
        var until = DateTime.UtcNow.AddSeconds(60);
        Dictionary<double, TradingPlatform.PresentationLayer.Renderers.Table.TableItem> rows;
        do
        {
            Thread.Sleep(50);
            rows = panel.Table.RowsArray.ToDictionary(r => (double)r.item.GetCellValue(0).Item1, r => r.item);
        }
        while (rows.Count < 2 && DateTime.UtcNow < until);
        return rows;
    }

    // The panel on a symbol adds up its last hour's trades per price: trades, volume, buy/sell volume and delta.
    [Fact]
    public void The_symbols_trades_of_the_range_are_added_up_per_price()
    {
        var rows = Levels("PS1");

        Assert.Equal(2, rows.Count);
        Assert.Equal(2, rows[10.00].GetCellValue(1).Item1);
        Assert.Equal(5d, rows[10.00].GetCellValue(4).Item1);
        Assert.Equal(-1d, rows[10.00].GetCellValue(9).Item1);
        Assert.Equal(5d, rows[10.01].GetCellValue(5).Item1);
        Assert.Equal(100d, rows[10.01].GetCellValue(6).Item1);
    }

    // A volume filter counts only the trades at or above it; those show as the filtered volumes.
    [Fact]
    public void The_volume_filter_keeps_the_larger_trades_as_filtered_volume()
    {
        var rows = Levels("PS2", filteredVolume: 3);

        Assert.Equal(5d, rows[10.01].GetCellValue(16).Item1);
        Assert.Equal(3d, rows[10.00].GetCellValue(20).Item1);
        Assert.Equal(0d, rows[10.00].GetCellValue(18).Item1);
    }
}
