using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace OrderPlacingStrategies.Tests;

/// <summary>
/// One connection of the test broker for the whole run (the core is a singleton); each test trades its own symbol. As
/// with a live connection, the broker's messages reach the core through the connection's queue, after its answers.
/// </summary>
public static class TradingMarket
{
    private static readonly Lazy<Connection> connection = new(() =>
    {
        Core.Instance.Initialize();
        var info = new ConnectionInfo { Name = "Order placing tests", VendorName = TradingTestVendor.VENDOR_NAME, Settings = new List<SettingItem>(), SyncMsgProcessing = false };
        var result = Core.Instance.Connections.CreateConnection(info);
        result.Connect();
        Assert.True(result.Connected);
        return result;
    });

    public static Connection Connection => connection.Value;

    public static TradingTestVendor Vendor => (TradingTestVendor)Connection.Vendor;

    public static Account Account => Connection.BusinessObjects.GetAccount(TradingTestVendor.ACCOUNT_ID);

    /// <summary>A new symbol with a tick of 0.25, quoted at the given bid and ask.</summary>
    public static Symbol AddSymbol(double bid = 100, double ask = 100.25)
    {
        string id = "S" + Guid.NewGuid().ToString("N");
        Vendor.AddSymbol(id, 0.25);
        Vendor.SetQuote(id, bid, ask);
        WaitFor(() => Connection.BusinessObjects.GetSymbol(id)?.Ask == ask, "the new symbol");
        return Connection.BusinessObjects.GetSymbol(id);
    }

    public static PlaceOrderRequestParameters Request(Symbol symbol, Side side, string orderTypeId, double quantity, double price = double.NaN)
        => new() { Symbol = symbol, Account = Account, Side = side, OrderTypeId = orderTypeId, Quantity = quantity, Price = price };

    /// <summary>A strategy from the core's registry, with the named settings set.</summary>
    public static OrderPlacingStrategy CreateStrategy(string name, params (string setting, object value)[] values)
    {
        _ = Connection;
        var strategy = Core.Instance.OrderPlacingStrategies.CreateStrategy(Core.Instance.OrderPlacingStrategies.All.Single(s => s.Name == name));
        var settings = strategy.Settings;
        foreach (var (setting, value) in values)
        {
            var item = settings.GetItemByName(setting);
            Assert.NotNull(item);
            item.Value = item is SettingItemSelectorLocalized selector ? selector.Items.First(i => Equals(i.Value, value)) : value;
        }
        strategy.Settings = settings;
        return strategy;
    }

    public static Task<TradingOperationResult> Run(OrderPlacingStrategy strategy, PlaceOrderRequestParameters request)
        => Task.Run(() => strategy.PlaceOrder(request));

    public static void WaitFor(Func<bool> condition, string what, int seconds = 60)
    {
        var deadline = DateTime.UtcNow.AddSeconds(seconds);
        while (!condition())
        {
            if (DateTime.UtcNow > deadline)
                throw new TimeoutException("Timed out waiting for " + what);
            Thread.Sleep(10);
        }
    }

    public static TradingPlatform.BusinessLayer.LocalOrders.LocalOrder[] LocalOrders(Symbol symbol)
        => Core.Instance.LocalOrders.Orders.Where(o => o.Symbol == symbol).ToArray();
}
