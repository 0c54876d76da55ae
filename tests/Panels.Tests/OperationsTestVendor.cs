using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace Panels.Tests;

/// <summary>A second test broker: one account, a deposit operation (confirmed before it runs; its amount has a link), minute bars of any range
/// and the positions the tests push.</summary>
public class OperationsTestVendor : Vendor
{
    public const string VENDOR_NAME = "Panels operations vendor";
    public const string ACCOUNT_ID = "OPS-ACCOUNT";
    public readonly List<double> Deposits = new();

    public static VendorMetaData GetVendorMetaData() => new() { VendorName = VENDOR_NAME };

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
        => new List<MessageAccount> { new() { AccountId = ACCOUNT_ID, AccountName = ACCOUNT_ID, Balance = 1000 } };

    public override IList<MessageAccountOperation> GetAccountOperations(CancellationToken token) => new List<MessageAccountOperation>
    {
        new()
        {
            Name = "Deposit",
            ButtonText = "Deposit",
            // the amount's link fills in the most, as 022's margin borrow/repay amounts do
            Settings = new List<SettingItem> { new SettingItemDoubleWithLink("Amount", 0d, s => ((SettingItemDouble)s).Value = ((SettingItemDouble)s).Maximum) { Maximum = 1000, LinkText = "Max" } },
            BuildConfirmationHandler = s => $"Deposit {s.GetItemByName("Amount").Value}?",
            ExecuteHandler = s => { lock (this.Deposits) this.Deposits.Add((double)s.GetItemByName("Amount").Value); }
        }
    };

    /// <summary>One bar a minute, closing at 100 + its minute of the day.</summary>
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters request)
    {
        var bars = new List<IHistoryItem>();
        for (var t = request.FromTime; t < request.ToTime; t = t.AddMinutes(1))
            bars.Add(new HistoryItemBar { TicksLeft = t.Ticks, Open = 100, High = 101, Low = 99, Close = 100 + t.Minute, Volume = 5 });
        return bars;
    }

    public Symbol AddSymbol(string id, double bid, double ask)
    {
        this.PushMessage(new MessageSymbol(id) { Name = id, TickSize = 0.01, LotSize = 1, LotStep = 1, MinLot = 1, MaxLot = 100, HistoryType = HistoryType.Last });
        this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));
        return OpsMarket.Connection.BusinessObjects.GetSymbol(id);
    }

    public void Quote(string id, double bid, double ask) => this.PushMessage(new Quote(id, bid, 1, ask, 1, DateTime.UtcNow));

    public void OpenPosition(string symbolId, double price) => this.PushMessage(new MessageOpenPosition(symbolId)
    {
        PositionId = "POS-" + symbolId, AccountId = ACCOUNT_ID, Side = Side.Buy, Quantity = 1, OpenPrice = price, OpenTime = DateTime.UtcNow
    });
}

public static class OpsMarket
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Operations tests", VendorName = OperationsTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = true };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static Connection Connection => connection.Value;

    public static OperationsTestVendor Vendor => (OperationsTestVendor)Connection.Vendor;
}
