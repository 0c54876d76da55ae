using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

/// <summary>A market for the alerts manager and time and sales tests: its symbols carry one price field of their own
/// (the fixed fields are matched by hidden names), and it sends trades.</summary>
public class AlertsAndTradesTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels misc test vendor";

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public void SendSymbol(string id, double fairPrice) => this.PushMessage(new MessageSymbol(id)
    {
        Name = id, TickSize = 0.01, HistoryType = HistoryType.Last,
        SymbolAdditionalInfo = [new AdditionalInfoItemBasic { Id = "fairPrice", DataType = ComparingType.Double, Value = fairPrice }],
    });

    public void SendLast(string id, double price, double size, AggressorFlag flag, DateTime? time = null)
        => this.PushMessage(new Last(id, price, size, time ?? DateTime.UtcNow) { AggressorFlag = flag });

    /// <summary>A connection of this vendor (the core initialized once for the run).</summary>
    public static Connection Connect(string name)
    {
        _ = TestMarket.Connection;
        var connection = Core.Instance.Connections.CreateConnection(new ConnectionInfo
        { Name = name, VendorName = VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true });
        connection.Connect();
        return connection;
    }
}
