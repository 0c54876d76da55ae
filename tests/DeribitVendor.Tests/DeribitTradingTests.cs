using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace DeribitVendor.Tests;

/// <summary>The trading layer (DeribitTradingVendor, the inner vendor DeribitInternalVendor) through the core against the replacement exchange.</summary>
[Collection(DeribitCollection.Name)]
public sealed class DeribitTradingTests
{
    private readonly DeribitFixture fixture;

    public DeribitTradingTests(DeribitFixture fixture) => this.fixture = fixture;

    private Symbol Perpetual => fixture.Connection.BusinessObjects.GetSymbol("BTC-PERPETUAL");

    private Account Account => fixture.Connection.BusinessObjects.Accounts.Single();

    [Fact]
    public void AccountAndBalancesAfterConnect()
    {
        Assert.Equal(("7001", "deribit-user"), (Account.Id, Account.Name));
        MessageCryptoAssetBalances Btc() => fixture.Connection.Vendor.GetCryptoAssetBalances(CancellationToken.None).Single(b => b.AssetId == "BTC");
        // 1.5 BTC less the fees of the other tests' fills (portfolio pushes); nothing held by orders or positions between tests
        fixture.WaitFor(() => Btc().TotalBalance == (double)fixture.Server.Balance("BTC"), "the balance");
        var btc = Btc();
        Assert.Equal(0d, btc.ReservedBalance);
        Assert.InRange(btc.TotalBalance, 1.4999, 1.5);
        Assert.Equal(btc.TotalBalance, btc.AvailableBalance);
        Assert.Contains(fixture.Connection.OrderTypes, t => t.Id == OrderType.Limit);
    }

    [Fact]
    public void PlacesAndCancelsALimitOrderThroughTheCore()
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Perpetual, Account = Account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 39000, Quantity = 100, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.Orders.Any(o => o.Price == 39000), "the order");
        var order = Core.Instance.Orders.Single(o => o.Price == 39000);
        Assert.Equal((Side.Buy, 100d, TimeInForce.GTC, "7001"), (order.Side, order.TotalQuantity, order.TimeInForce, order.Account.Id));
        Assert.Contains(order.Id, fixture.Server.LiveOrderIds);

        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order }).Status);
        fixture.WaitFor(() => !Core.Instance.Orders.Any(o => o.Id == order.Id), "the order to leave");
        Assert.DoesNotContain(order.Id, fixture.Server.LiveOrderIds);

        // a second cancel is refused with the exchange's reason
        var again = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        Assert.Equal((TradingOperationResultStatus.Failure, "not_open_order"), (again.Status, again.Message));
    }

    [Fact]
    public void MarketOrderComesBackAsATradeAndAPositionThenClosesIt()
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Perpetual, Account = Account, Side = Side.Sell, OrderTypeId = OrderType.Market, Quantity = 200, TimeInForce = TimeInForce.IOC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id) != null
            && fixture.Connection.BusinessObjects.Trades.Any(t => t.Quantity == 200), "the position and the trade");
        var trade = fixture.Connection.BusinessObjects.Trades.Single(t => t.Quantity == 200);
        Assert.Equal((40000d, Side.Sell, -0.0000025), (trade.Price, trade.Side, trade.Fee.Value));
        var position = Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id);
        Assert.Equal((Side.Sell, 200d, 40000d), (position.Side, position.Quantity, position.OpenPrice));

        var closed = Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = position, CloseQuantity = 200 });
        Assert.Equal(TradingOperationResultStatus.Success, closed.Status);
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id) == null, "the position to close");
        Assert.Equal(0, fixture.Server.PositionSize("BTC-PERPETUAL"));
    }

    // Fault: a market order filled at the mark price although the exchange quoted the instrument (a buy takes the ask, a sell the bid).
    [Fact]
    public void MarketOrdersFillAtTheQuotedAskAndBid()
    {
        fixture.Server.PublishQuote("BTC-PERPETUAL", 40100, 50, 40110, 50, DateTime.UtcNow);
        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Perpetual, Account = Account, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = 30, TimeInForce = TimeInForce.IOC
        });
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id) != null, "the position");
        Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id), CloseQuantity = 30 });
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id) == null
            && fixture.Connection.BusinessObjects.Trades.Any(t => t.Quantity == 30 && t.Side == Side.Sell), "the position to close");
        fixture.Server.SetMarkPrice("BTC-PERPETUAL", 40000);
        var trades = fixture.Connection.BusinessObjects.Trades.Where(t => t.Quantity == 30).ToArray();
        Assert.Equal((40110d, 40100d), (trades.Single(t => t.Side == Side.Buy).Price, trades.Single(t => t.Side == Side.Sell).Price));
    }

    [Fact]
    public void ModifyRefusesAChangedTimeInForce_AnAmountOffTheContractSizeIsRefusedByTheExchange()
    {
        var offSize = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Perpetual, Account = Account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 38000, Quantity = 15, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Failure, offSize.Status);
        Assert.Contains("multiple of contract size", offSize.Message);

        Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Perpetual, Account = Account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 38500, Quantity = 10, TimeInForce = TimeInForce.GTC
        });
        fixture.WaitFor(() => Core.Instance.Orders.Any(o => o.Price == 38500), "the order");
        var order = Core.Instance.Orders.Single(o => o.Price == 38500);
        try
        {
            // the exchange's edit takes no time in force: the vendor refuses the change before any request
            var modified = fixture.Connection.Vendor.ModifyOrder(new ModifyOrderRequestParameters(order) { TimeInForce = TimeInForce.IOC, Price = 38600 });
            Assert.Equal((TradingOperationResultStatus.Failure, "{TIFCanNotBeChanged}"), (modified.Status, modified.Message));
            Assert.Equal(38500, Core.Instance.Orders.Single(o => o.Id == order.Id).Price);
        }
        finally
        {
            Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
        }
    }

    [Fact]
    public void StopMarketOrderWaitsUntriggeredThenFillsWhenTheMarkReachesIt()
    {
        var stop = fixture.Connection.OrderTypes.Single(t => t.Behavior == OrderTypeBehavior.Stop);
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = Perpetual, Account = Account, Side = Side.Buy, OrderTypeId = stop.Id, TriggerPrice = 40500, Quantity = 50, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.Orders.Any(o => o.TriggerPrice == 40500), "the stop");
        var order = Core.Instance.Orders.Single(o => o.TriggerPrice == 40500);
        Assert.Equal((stop.Id, OrderStatus.Opened), (order.OrderTypeId, order.Status));

        fixture.Server.SetMarkPrice("BTC-PERPETUAL", 40500);
        try
        {
            fixture.WaitFor(() => !Core.Instance.Orders.Any(o => o.Id == order.Id)
                && fixture.Connection.BusinessObjects.Trades.Any(t => t.Quantity == 50 && t.Side == Side.Buy), "the trigger and the fill");
            Assert.Equal(40500d, fixture.Connection.BusinessObjects.Trades.Single(t => t.Quantity == 50 && t.Side == Side.Buy).Price);
            Assert.Equal(50, fixture.Server.PositionSize("BTC-PERPETUAL"));
        }
        finally
        {
            fixture.Server.SetMarkPrice("BTC-PERPETUAL", 40000);
            fixture.WaitFor(() => Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id) != null, "the position");
            Core.Instance.ClosePosition(new ClosePositionRequestParameters { Position = Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id), CloseQuantity = 50 });
            fixture.WaitFor(() => Core.Instance.GetPositionById("BTC-PERPETUAL", fixture.Connection.Id) == null, "the position to close");
        }
    }
}
