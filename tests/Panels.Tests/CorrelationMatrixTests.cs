using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer.Plugins;

namespace Panels.Tests;

public class CorrelationMatrixTests
{
    [Fact]
    public void Stat_matrix_shows_the_correlation_of_two_dropped_symbols()
    {
        var (a, b) = HistoryTestVendor.TwoSymbols();
        var panel = PanelTests.Open<CorrelationMatrixPanel.CorrelationMatrixPanel>("StatMatrixPanel");

        panel.OnDragDrop(new NativeDragEventArgs(null, new object[] { new Dropped(a), new Dropped(b) }, Point.Empty));

        var updates = ((Headless)(object)panel.Window.Browser).Updates;
        string data = null;
        for (int i = 0; i < 2400 && data == null; i++, Thread.Sleep(25))
        {
            panel.OnAsyncTimer();
            lock (updates)
                data = updates.LastOrDefault(u => u.Value?.StartsWith("UpdateData(") == true && u.Value.Contains("\"Text\":\"1\"")).Value;
        }
        // b's closes are a's times two: their correlation is 1
        Assert.NotNull(data);
    }

    private sealed class Dropped(Symbol symbol) : ICurrentSymbol
    {
        public Symbol CurrentSymbol { get; set; } = symbol;
    }
}

/// <summary>A broker that serves minute bars: the second symbol's closes are twice the first's.</summary>
public class HistoryTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels history test vendor";
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Panels history tests", VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public static (Symbol, Symbol) TwoSymbols()
    {
        var vendor = (HistoryTestVendor)connection.Value.Vendor;
        foreach (var id in new[] { "HA", "HB" })
            vendor.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 100, HistoryType = HistoryType.Last });
        return (connection.Value.BusinessObjects.GetSymbol("HA"), connection.Value.BusinessObjects.GetSymbol("HB"));
    }

    /// <summary>Two contracts of one root: the front one expires in two days, the next in three months.</summary>
    public static (Symbol, Symbol) TwoFutures(double frontVolume, double nextVolume)
    {
        var vendor = (HistoryTestVendor)connection.Value.Vendor;
        var now = DateTime.UtcNow;
        foreach (var (id, expiration, volume) in new[] { ("ESF", now.AddDays(2), frontVolume), ("ESN", now.AddMonths(3), nextVolume) })
        {
            vendor.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.25, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 100, SymbolType = SymbolType.Futures, Root = "ES", ExpirationDate = expiration });
            vendor.PushMessage(new DayBar(id, now) { Volume = volume });
        }
        return (connection.Value.BusinessObjects.GetSymbol("ESF"), connection.Value.BusinessObjects.GetSymbol("ESN"));
    }

    public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters request)
        => request.Root != "ES" ? new List<MessageSymbolInfo>() : new List<MessageSymbolInfo>
        {
            new() { Id = "ESF", Name = "ESF", SymbolType = SymbolType.Futures, Root = "ES" },
            new() { Id = "ESN", Name = "ESN", SymbolType = SymbolType.Futures, Root = "ES" },
        };

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var period = (request.Aggregation as HistoryAggregationTime)?.Period ?? Period.MIN1;
        var to = request.ToTime == default ? DateTime.UtcNow : request.ToTime;
        var from = request.FromTime < to.AddDays(-30) ? to.AddDays(-30) : request.FromTime;
        int factor = request.SymbolId == "HB" || request.Symbol?.Id == "HB" ? 2 : 1;
        var bars = new List<IHistoryItem>();
        int n = 0;
        from = new DateTime(from.Ticks - from.Ticks % period.Ticks, DateTimeKind.Utc);
        for (var t = from; t < to && bars.Count < 2000; t += period.Duration, n++)
        {
            double close = factor * (100 + 10 * Math.Sin(t.Ticks / period.Ticks / 5.0) + t.Ticks / period.Ticks % 7);
            bars.Add(new HistoryItemBar { TicksLeft = t.Ticks, Open = close, High = close, Low = close, Close = close, Volume = 1 });
        }
        return bars;
    }
}
