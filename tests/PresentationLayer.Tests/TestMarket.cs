using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace PresentationLayer.Tests;

/// <summary>The tests' market: a vendor the core finds in the test's folder; each test adds its own symbols and trades.</summary>
public class PresentationTestVendor : Vendor
{
    public const string VENDOR_NAME = "Presentation layer test vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void AddSymbol(string id) => this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, HistoryType = HistoryType.Last });

    public void PushLast(string symbolId, double price) => this.PushMessage(new Last(symbolId, price, 1, DateTime.UtcNow));

    public void PushQuote(string symbolId, double bid, double ask) => this.PushMessage(new Quote(symbolId, bid, 1, ask, 1, DateTime.UtcNow));
}

/// <summary>One connection of the test vendor for the whole run (the core is a singleton).</summary>
public static class TestMarket
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Presentation layer tests", VendorName = PresentationTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static Connection Connection => connection.Value;

    public static PresentationTestVendor Vendor => (PresentationTestVendor)Connection.Vendor;

    public static Symbol AddSymbol(string prefix)
    {
        string id = prefix + Guid.NewGuid().ToString("N")[..8];
        Vendor.AddSymbol(id);
        return Connection.BusinessObjects.GetSymbol(id) ?? throw new InvalidOperationException("symbol " + id + " not created");
    }
}
