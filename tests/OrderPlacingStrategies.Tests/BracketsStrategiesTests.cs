using TradingPlatform.BusinessLayer;

namespace OrderPlacingStrategies.Tests;

public class BracketsStrategiesTests
{
    private static bool IsReduceOnly(PlaceOrderRequestParameters request) => request.AdditionalParameters.GetItemByName("Reduce-Only")?.Value is true;

    private static (Side, string, double, bool)[] ClosingOrders(Symbol symbol)
        => TradingMarket.Vendor.Placed.Where(p => p.request.Symbol == symbol).Skip(1)
            .Select(p => (p.request.Side, p.request.OrderTypeId, p.request.Quantity, IsReduceOnly(p.request))).ToArray();

    [Fact]
    public void LocalBrackets_Simple_PlacesTheEntry_ShowsLocalStopLossAndTakeProfit_AndClosesWithAReduceOnlyOrderWhenThePriceCrossesOne()
    {
        var symbol = TradingMarket.AddSymbol(100, 100.25);
        var strategy = TradingMarket.CreateStrategy("Local SL/TP",
            ("stopLossEnabled", true), ("stopLossValue", 4.0), ("takeProfitEnabled", true), ("takeProfitValue", 8.0));

        var run = TradingMarket.Run(strategy, TradingMarket.Request(symbol, Side.Buy, OrderType.Market, 2));

        TradingMarket.WaitFor(() => TradingMarket.LocalOrders(symbol).Length == 2, "the local SL and TP");
        Assert.Equal(new[] { (Side.Sell, 2.0, 99.25), (Side.Sell, 2.0, 102.25) },
            TradingMarket.LocalOrders(symbol).Select(o => (o.Side, o.TotalQuantity, o.TriggerPrice)).OrderBy(o => o.TriggerPrice));

        TradingMarket.Vendor.SetQuote(symbol.Id, 99.25, 99.5);

        Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
        Assert.Equal(TradingOperationResultStatus.Success, run.Result.Status);
        Assert.Equal(new[] { (Side.Sell, OrderType.Market, 2.0, true) }, ClosingOrders(symbol));
        Assert.Empty(TradingMarket.LocalOrders(symbol));
        Assert.DoesNotContain(Core.Instance.Positions, p => p.Symbol == symbol);
    }

    [Fact]
    public void LocalBrackets_Tiered_SplitsTheFillAcrossTiers_AndClosesEachTierOnItsOwnLevel()
    {
        var symbol = TradingMarket.AddSymbol(100, 100.25);
        var strategy = TradingMarket.CreateStrategy("Local SL/TP", ("mode", 1),
            ("tier0Enabled", true), ("tier0StopLossValue", 4.0), ("tier0TakeProfitValue", 4.0), ("tier0Quantity", 50.0),
            ("tier1Enabled", true), ("tier1StopLossValue", 8.0), ("tier1TakeProfitValue", 8.0), ("tier1Quantity", 50.0));

        var run = TradingMarket.Run(strategy, TradingMarket.Request(symbol, Side.Buy, OrderType.Market, 2));

        TradingMarket.WaitFor(() => TradingMarket.LocalOrders(symbol).Length == 4, "the tiers' local orders");
        Assert.Equal(new[] { 98.25, 99.25, 101.25, 102.25 }, TradingMarket.LocalOrders(symbol).Select(o => o.TriggerPrice).OrderBy(p => p));
        Assert.All(TradingMarket.LocalOrders(symbol), o => Assert.Equal(1.0, o.TotalQuantity));

        TradingMarket.Vendor.SetQuote(symbol.Id, 101.25, 101.5);
        TradingMarket.WaitFor(() => TradingMarket.LocalOrders(symbol).Length == 2, "the first tier to close");
        Assert.Equal(new[] { 98.25, 102.25 }, TradingMarket.LocalOrders(symbol).Select(o => o.TriggerPrice).OrderBy(p => p));
        TradingMarket.Vendor.SetQuote(symbol.Id, 98.25, 98.5);

        Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
        Assert.Equal(TradingOperationResultStatus.Success, run.Result.Status);
        Assert.Equal(new[] { (Side.Sell, OrderType.Market, 1.0, true), (Side.Sell, OrderType.Market, 1.0, true) }, ClosingOrders(symbol));
        Assert.Empty(TradingMarket.LocalOrders(symbol));
    }

    [Fact]
    public void LocalBrackets_TiersNotSummingTo100Percent_AreRefusedWithTheStrategysMessage()
    {
        var symbol = TradingMarket.AddSymbol();
        var strategy = TradingMarket.CreateStrategy("Local SL/TP", ("mode", 1),
            ("tier0Enabled", true), ("tier0Quantity", 50.0), ("tier1Enabled", true), ("tier1Quantity", 30.0));

        var result = strategy.PlaceOrder(TradingMarket.Request(symbol, Side.Buy, OrderType.Market, 2));

        Assert.Equal(TradingOperationResultStatus.Failure, result.Status);
        Assert.Equal("Invalid quantity settings (Sum should be equals 100%)", result.Message);
        Assert.Empty(TradingMarket.Vendor.Placed.Where(p => p.request.Symbol == symbol));
    }

    [Fact]
    public void AdvancedBrackets_JoinTheBracketsOfAGrowingPositionIntoOneLinkedStopLossAndTakeProfit()
    {
        var symbol = TradingMarket.AddSymbol(100, 100.25);
        PlaceOrderRequestParameters EntryWithBrackets()
        {
            var request = TradingMarket.Request(symbol, Side.Buy, OrderType.Market, 1);
            request.StopLoss = SlTpHolder.CreateSL(4, PriceMeasurement.Offset);
            request.TakeProfit = SlTpHolder.CreateTP(8, PriceMeasurement.Offset);
            return request;
        }
        var strategy = TradingMarket.CreateStrategy("Advanced SL/TP");

        var run = TradingMarket.Run(strategy, EntryWithBrackets());
        TradingMarket.WaitFor(() => TradingMarket.Vendor.WorkingOrders(symbol.Id).Length == 2, "the entry's brackets");
        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(EntryWithBrackets()).Status);

        TradingMarket.WaitFor(() =>
        {
            var orders = TradingMarket.Vendor.WorkingOrders(symbol.Id);
            return orders.Length == 2 && orders.All(o => o.TotalQuantity == 2 && !string.IsNullOrEmpty(o.GroupId) && o.GroupId == orders[0].GroupId);
        }, "one linked SL and TP for the whole position");
        Assert.Equal(new[] { (OrderType.Stop, 99.25), (OrderType.Limit, 102.25) },
            TradingMarket.Vendor.WorkingOrders(symbol.Id).Select(o => (o.OrderTypeId, o.OrderTypeId == OrderType.Stop ? o.TriggerPrice : o.Price)).OrderBy(o => o.Item2));

        strategy.Cancel();
        Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
        Assert.Equal(TradingOperationResultStatus.Success, run.Result.Status);
    }

    // after a close of the position that the connection refuses, the strategy still sizes the brackets to the
    // position when it grows
    [Fact]
    public void AdvancedBrackets_AfterARefusedClose_StillGrowTheBracketsWithThePosition()
    {
        var symbol = TradingMarket.AddSymbol(100, 100.25);
        PlaceOrderRequestParameters EntryWithBrackets()
        {
            var request = TradingMarket.Request(symbol, Side.Buy, OrderType.Market, 1);
            request.StopLoss = SlTpHolder.CreateSL(4, PriceMeasurement.Offset);
            request.TakeProfit = SlTpHolder.CreateTP(8, PriceMeasurement.Offset);
            return request;
        }
        var strategy = TradingMarket.CreateStrategy("Advanced SL/TP");

        var run = TradingMarket.Run(strategy, EntryWithBrackets());
        // the core has the brackets after the position (the broker's messages come in order)
        TradingMarket.WaitFor(() => Core.Instance.Orders.Count(o => o.Symbol == symbol) == 2, "the entry's brackets");
        var position = Core.Instance.Positions.Single(p => p.Symbol == symbol);
        // the strategy's own check of the entry's fill runs 2 s after it
        Thread.Sleep(3000);
        Assert.Equal(TradingOperationResultStatus.Failure, Core.Instance.ClosePosition(position).Status);
        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(TradingMarket.Request(symbol, Side.Buy, OrderType.Market, 1)).Status);

        TradingMarket.WaitFor(() =>
        {
            var orders = TradingMarket.Vendor.WorkingOrders(symbol.Id);
            return orders.Length == 2 && orders.All(o => o.TotalQuantity == 2);
        }, "the SL and TP grown to the whole position");

        strategy.Cancel();
        Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
    }
}
