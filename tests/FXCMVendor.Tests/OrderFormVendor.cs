using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace FXCMVendor.Tests;

/// <summary>
/// A connection with one forex symbol and one account, for the order forms and confirmations of the part's order types
/// (a symbol and account come only from a connection).
/// </summary>
public sealed class OrderFormVendor : Vendor
{
    public const string VENDOR_NAME = "FXCM order forms (tests)";

    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = VENDOR_NAME, VendorName = VENDOR_NAME, Settings = new List<SettingItem>() };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static Symbol Symbol => connection.Value.BusinessObjects.GetSymbol("EURUSD");

    public static Account Account => connection.Value.BusinessObjects.GetAccount("A1");

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        => new List<MessageSymbol> { new("EURUSD") { Name = "EUR/USD", TickSize = 0.00001, LotSize = 1000, LotStep = 1, MinLot = 1 } };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = "A1", AccountName = "A1", Balance = 1000 } };
}
