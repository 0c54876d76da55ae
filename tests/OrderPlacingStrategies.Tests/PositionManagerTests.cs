using RangeBreakoutStrategy;
using TradingPlatform.BusinessLayer;

namespace OrderPlacingStrategies.Tests;

public class PositionManagerTests
{
    [Fact]
    public void PositionManager_FlagsStopLossTakeProfit_AndATrailingStopThatOnlyMovesUp()
    {
        var symbol = TradingMarket.AddSymbol(100, 100.25);
        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.PlaceOrder(TradingMarket.Request(symbol, Side.Buy, OrderType.Market, 1)).Status);
        TradingMarket.WaitFor(() => Core.Instance.Positions.Any(p => p.Symbol == symbol), "the position");
        var position = Core.Instance.Positions.Single(p => p.Symbol == symbol);
        var manager = new PositionManager(position);
        manager.SetStopLoss(4);
        manager.SetTakeProfit(8);
        manager.SetTrailingStop(4);
        Last Trade(double price) => new(symbol.Id, price, 1, DateTime.UtcNow);

        Assert.Equal((99.25, 102.25, 99.25), (manager.StopLossPrice, manager.TakeProfitPrice, manager.TrailingStopPrice));

        manager.ProcessNewLast(Trade(101));
        Assert.Equal(100.0, manager.TrailingStopPrice);
        manager.ProcessNewLast(Trade(100.5));
        Assert.Equal(100.0, manager.TrailingStopPrice);
        Assert.False(manager.IsTrailingStopTriggered);

        manager.ProcessNewLast(Trade(99.75));
        Assert.Equal((true, false, false), (manager.IsTrailingStopTriggered, manager.IsStopLossTriggered, manager.IsTakeProfitTriggered));
        manager.ProcessNewLast(Trade(99));
        Assert.True(manager.IsStopLossTriggered);
        manager.ProcessNewLast(Trade(102.5));
        Assert.Equal((false, true), (manager.IsStopLossTriggered, manager.IsTakeProfitTriggered));
    }
}
