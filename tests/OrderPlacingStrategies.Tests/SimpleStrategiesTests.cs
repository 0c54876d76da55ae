using TradingPlatform.BusinessLayer;

namespace OrderPlacingStrategies.Tests;

public class SimpleStrategiesTests
{
    [Fact]
    public void Iceberg_PlacesTheQuantityInVisibleSlices_EachAfterThePreviousOneFilled()
    {
        var symbol = TradingMarket.AddSymbol();
        var strategy = TradingMarket.CreateStrategy("Iceberg", ("Display quantity", 3));

        var run = TradingMarket.Run(strategy, TradingMarket.Request(symbol, Side.Buy, OrderType.Limit, 10, 99));

        for (int slice = 0; slice < 3; slice++)
        {
            TradingMarket.WaitFor(() => TradingMarket.Vendor.WorkingOrders(symbol.Id).Length > 0, $"slice {slice + 1}");
            var order = Assert.Single(TradingMarket.Vendor.WorkingOrders(symbol.Id));
            Assert.Equal((3.0, 99.0), (order.TotalQuantity, order.Price));
            TradingMarket.Vendor.FillOrder(order.OrderId);
        }

        Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
        Assert.Equal(TradingOperationResultStatus.Success, run.Result.Status);
        Assert.Equal(new[] { 3.0, 3, 3, 1 }, TradingMarket.Vendor.Placed.Where(p => p.request.Symbol == symbol).Select(p => p.request.Quantity));
    }

    [Fact]
    public void Iceberg_WithVariance_PlacesNoMoreThanTheOrderQuantity()
    {
        // 100 ± 99% draws a slice of 1 to 198 for an order of 101: about half the runs draw more than the order.
        for (int run = 0; run < 12; run++)
        {
            var symbol = TradingMarket.AddSymbol();
            var strategy = TradingMarket.CreateStrategy("Iceberg", ("Display quantity", 100), ("Display quantity variance (%)", 99));

            var placing = TradingMarket.Run(strategy, TradingMarket.Request(symbol, Side.Buy, OrderType.Limit, 101, 99));
            TradingMarket.WaitFor(() =>
            {
                foreach (var order in TradingMarket.Vendor.WorkingOrders(symbol.Id))
                    TradingMarket.Vendor.FillOrder(order.OrderId);
                return placing.IsCompleted;
            }, "the iceberg run");

            Assert.Equal(TradingOperationResultStatus.Success, placing.Result.Status);
            Assert.Equal(101.0, TradingMarket.Vendor.Placed.Where(p => p.request.Symbol == symbol).Sum(p => p.request.Quantity));
        }
    }

    [Fact]
    public void OrdersGrid_PlacesItsLadderOfLimitOrders_AndAStopLossBeyondTheLastLevel()
    {
        var symbol = TradingMarket.AddSymbol(100.5, 100.75);
        var strategy = TradingMarket.CreateStrategy("Orders grid", ("ordersCount", 3), ("priceStep", 2.0), ("isStopLossEnabled", true), ("stopLossOffset", 2.0));

        var result = strategy.PlaceOrder(TradingMarket.Request(symbol, Side.Buy, OrderType.Limit, 6, 100));

        Assert.Equal(TradingOperationResultStatus.Success, result.Status);
        var orders = TradingMarket.Vendor.WorkingOrders(symbol.Id).OrderBy(o => o.OrderId.Length).ThenBy(o => o.OrderId).ToArray();
        Assert.Equal(new[]
        {
            (Side.Buy, OrderType.Limit, 100.0, 2.0),
            (Side.Buy, OrderType.Limit, 99.5, 2.0),
            (Side.Buy, OrderType.Limit, 99.0, 2.0),
            (Side.Sell, OrderType.Stop, 98.5, 6.0),
        }, orders.Select(o => (o.Side, o.OrderTypeId, o.OrderTypeId == OrderType.Stop ? o.TriggerPrice : o.Price, o.TotalQuantity)));
    }

    [Fact]
    public void Scheduled_HoldsTheOrderAsALocalEntry_AndPlacesItAtItsTime()
    {
        var symbol = TradingMarket.AddSymbol();
        var releaseTime = Core.Instance.TimeUtils.DateTimeUtcNow.AddSeconds(1.5);
        var strategy = TradingMarket.CreateStrategy("Scheduled", ("time", releaseTime));

        var run = TradingMarket.Run(strategy, TradingMarket.Request(symbol, Side.Buy, OrderType.Limit, 1, 99));

        TradingMarket.WaitFor(() => TradingMarket.LocalOrders(symbol).Length == 1, "the pending local entry");
        Assert.Equal("Scheduled Limit", TradingMarket.LocalOrders(symbol)[0].OrderType.Name);
        Assert.Empty(TradingMarket.Vendor.Placed.Where(p => p.request.Symbol == symbol));
        Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
        Assert.Equal(TradingOperationResultStatus.Success, run.Result.Status);
        var placed = Assert.Single(TradingMarket.Vendor.Placed.Where(p => p.request.Symbol == symbol));
        Assert.True(placed.time >= releaseTime);
        Assert.Empty(TradingMarket.LocalOrders(symbol));
    }
}
