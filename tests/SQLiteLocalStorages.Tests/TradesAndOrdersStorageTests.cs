using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;
using TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;

namespace SQLiteLocalStorages.Tests;

public class TradesAndOrdersStorageTests
{
    private static readonly DateTime T0 = new(2026, 3, 2, 10, 0, 0, DateTimeKind.Utc);

    [Fact]
    public void UserTradesAreSavedInBatchesAndLoadedBackWithTheirStoredRange()
    {
        using var folder = new TempFolder();
        var storage = new SQLiteUserTradesLocalStorage.SQLiteUserTradesLocalStorage();
        storage.Connect(folder.File("trades.db"));

        // 12 trades: one full batch of 10 and a tail of 2.
        var trades = Enumerable.Range(0, 12).Select(i => new MessageTrade
        {
            TradeId = "T" + i, SymbolId = "ES", AccountId = "A1", DateTime = T0.AddMinutes(i), Price = 100 + i, Quantity = 1 + i,
            Side = i % 2 == 0 ? Side.Buy : Side.Sell, PositionImpactType = PositionImpactType.Close,
            GrossPnl = i == 3 ? new PnLItem { Value = 12.5, AssetID = "USD" } : null, OrderId = "O" + i, OrderTypeId = "Limit",
        }).ToList();
        var range = new Interval<DateTime>(T0, T0.AddMinutes(20));

        storage.Save(new UserTradesInterval { Interval = range, Trades = trades });
        var loaded = storage.Load(range).Trades.OrderBy(t => t.DateTime).ToList();

        Assert.Equal(trades.Select(t => (t.TradeId, t.DateTime, t.Price, t.Quantity, t.Side, t.OrderId)),
            loaded.Select(t => (t.TradeId, t.DateTime, t.Price, t.Quantity, t.Side, t.OrderId)));
        Assert.Equal((12.5, "USD"), (loaded[3].GrossPnl.Value, loaded[3].GrossPnl.AssetID));
        Assert.Null(loaded[4].GrossPnl);
        Assert.Equal(new[] { range }, storage.GetInfo().StoredIntervals);
    }

    [Fact]
    public void OrdersHistoryIsLoadedBackByUpdateTime()
    {
        using var folder = new TempFolder();
        var storage = new SQLiteOrdersHistoryLocalStorage.SQLiteOrdersHistoryLocalStorage();
        storage.Connect(folder.File("orders.db"));

        var orders = Enumerable.Range(0, 3).Select(i => new MessageOrderHistory("ES")
        {
            OrderId = "O" + i, AccountId = "A1", LastUpdateTime = T0.AddMinutes(i * 10), Status = OrderStatus.Filled, OrderTypeId = "Limit",
            TotalQuantity = 2, FilledQuantity = 2, Side = Side.Buy, TimeInForce = TimeInForce.Day, ExpirationTime = T0.AddDays(1),
            Price = 100.25 + i, AverageFillPrice = 100.25 + i,
        }).ToList();

        storage.Save(new OrdersHistoryInterval { Interval = new Interval<DateTime>(T0, T0.AddHours(1)), OrdersHistory = orders });

        // The range ends before the last order's update.
        var loaded = storage.Load(new Interval<DateTime>(T0, T0.AddMinutes(15))).OrdersHistory;

        Assert.Equal(new[] { ("O0", 100.25), ("O1", 101.25) }, loaded.Select(o => (o.OrderId, o.Price)).OrderBy(o => o.Item1));
        Assert.All(loaded, o => Assert.Equal((OrderStatus.Filled, "ES", double.NaN), (o.Status, o.SymbolId, o.TriggerPrice)));
        Assert.Equal(new[] { new Interval<DateTime>(T0, T0.AddHours(1)) }, storage.GetInfo().StoredIntervals);
    }
}
