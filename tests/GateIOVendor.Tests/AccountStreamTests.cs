using System.Text.Json.Nodes;
using GateIOVendor.API.Websocket;
using TradingPlatform.BusinessLayer;

namespace GateIOVendor.Tests;

/// <summary>The keyed connection's private stream: fills and exchange-side cancels, futures positions, trade history.</summary>
[Collection(GateIOCollection.Name)]
public sealed class AccountStreamTests
{
    private readonly GateIOFixture fixture;

    public AccountStreamTests(GateIOFixture fixture) => this.fixture = fixture;

    private Order Place(string symbolId, Side side, double price, double quantity) => GateIOVendorTests.Place(fixture, symbolId, side, price, quantity);

    [Fact]
    public void SpotFillAndExchangeCancel_ReachTheCore()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotOrders, "ETH_USDT") && fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotUserTrades, "ETH_USDT"), "the signed order channels");
        var order = Place("ETH_USDT", Side.Buy, 1800, 0.5);

        fixture.Server.Fill(order.Id, 0.2, 1799.5);
        fixture.WaitFor(() => Core.Instance.GetOrderById(order.Id, fixture.Private.Id)?.FilledQuantity == 0.2, "the partial fill");
        Assert.Equal(OrderStatus.PartiallyFilled, Core.Instance.GetOrderById(order.Id, fixture.Private.Id).Status);
        fixture.WaitFor(() => fixture.Private.BusinessObjects.Trades.Any(t => t.OrderId == order.Id), "the trade");
        var trade = fixture.Private.BusinessObjects.Trades.Single(t => t.OrderId == order.Id);
        Assert.Equal((Side.Buy, 1799.5, 0.2, "USDT"), (trade.Side, trade.Price, trade.Quantity, trade.Fee.AssetID));

        fixture.Server.CancelByExchange(order.Id);
        fixture.WaitFor(() => Core.Instance.GetOrderById(order.Id, fixture.Private.Id) == null, "the exchange's cancel");
        Assert.Equal(0, fixture.Server.RejectedSubscriptions);
    }

    // Fault: the exchange's fill of a resting spot order was pushed but not booked: the balances stayed as they were.
    // Selling 0.4 of 1 ETH at 2000 leaves 0.6 ETH and brings 800 USDT less the 0.1 % fee.
    [Fact]
    public void SpotLimitFill_IsBookedIntoTheBalances()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotUserTrades, "ETH_USDT") && fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotBalances, ""), "the signed channels");
        fixture.Server.SetSpotAccount("ETH", 1);
        fixture.Server.SetSpotAccount("USDT", 900, 100);
        fixture.WaitFor(() => fixture.SpotAccount.TryGetAssetBalances("ETH", out var eth) && eth.TotalBalance == 1 && fixture.SpotAccount.TryGetAssetBalances("USDT", out var usdt) && usdt.TotalBalance == 1000, "the balances");
        fixture.Server.Fill(Place("ETH_USDT", Side.Sell, 2000, 0.4).Id, 0.4, 2000);
        fixture.WaitFor(() => fixture.SpotAccount.TryGetAssetBalances("USDT", out var usdt) && Math.Abs(usdt.AvailableBalance - 1699.2) < 1e-9, "the USDT balance after the fill");
        fixture.WaitFor(() => fixture.SpotAccount.TryGetAssetBalances("ETH", out var eth) && Math.Abs(eth.TotalBalance - 0.6) < 1e-9, "the ETH balance after the fill");
    }

    [Fact]
    public void FuturesFills_OpenAPositionAndAreInTheTradeHistory()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesPositions, "BTC_USDT"), "the user's futures channels");
        var from = DateTime.UtcNow.AddMinutes(-1);
        var order = Place("BTC_USDT.usdt", Side.Buy, 40000, 4);
        fixture.Server.Fill(order.Id, 1, 40000);
        fixture.Server.Fill(order.Id, 3, 39990);
        fixture.WaitFor(() => Core.Instance.GetOrderById(order.Id, fixture.Private.Id) == null, "the filled order to leave");
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id)?.Quantity == 4, "the position");
        var position = Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id);
        Assert.Equal((Side.Buy, 39992.5), (position.Side, position.OpenPrice));
        Assert.Equal((4d, 39992.5), fixture.Private.Vendor.GetPositions(CancellationToken.None).Select(p => (p.Quantity, p.OpenPrice)).Single());

        var trades = fixture.Private.Vendor.GetTrades(new TradesHistoryRequestParameters { From = from, To = DateTime.UtcNow.AddMinutes(1), CancellationToken = CancellationToken.None })
            .Where(t => t.OrderId == order.Id).ToArray();
        Assert.Equal(new[] { (1d, 40000d), (3d, 39990d) }, trades.Select(t => (t.Quantity, t.Price)).ToArray());

        // Selling it all closes the position.
        var close = Place("BTC_USDT.usdt", Side.Sell, 41000, 4);
        fixture.Server.Fill(close.Id, 4, 41000);
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id) == null, "the position to close");
    }

    // Fault: reducing a contract position booked no realised profit into the futures account. A short of 10 BTC_USDT
    // (multiplier 0.0001) at 40000, 4 bought back at 30000, gains 4 x 10000 x 0.0001 = 4 USDT: 2500 - 40 - 12 in fees + 4.
    [Fact]
    public void ReducingAContractPosition_BooksItsProfitIntoTheFuturesAccount()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesPositions, "BTC_USDT") && fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesBalances, ""), "the user's futures channels");
        fixture.Server.SetFuturesAccount(2500, 2400);
        fixture.Server.Fill(Place("BTC_USDT.usdt", Side.Sell, 40000, 10).Id, 10, 40000);
        fixture.Server.Fill(Place("BTC_USDT.usdt", Side.Buy, 30000, 4).Id, 4, 30000);
        fixture.WaitFor(() => fixture.FuturesAccount.TryGetAssetBalances("USDT", out var usdt) && Math.Abs(usdt.TotalBalance - 2452) < 1e-9, "the balance with the profit");

        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id)?.Quantity == 6, "the rest of the position");
        Core.Instance.ClosePosition(Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id));
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id) == null, "the position to close");
    }

    // Fault: a contract fill reported its fee, but the fee was never taken from the futures account nor pushed on
    // futures.balances, so the account stayed 2500/2400. Fills of 4 and 6 contracts at 141.4 pay 0.1414 USDT.
    [Fact]
    public void FuturesFills_TakeTheirFeeFromTheFuturesAccount()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesPositions, "BTC_USDT") && fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesBalances, ""), "the user's futures channels");
        fixture.Server.SetFuturesAccount(2500, 2400);
        fixture.WaitFor(() => fixture.FuturesAccount.TryGetAssetBalances("USDT", out var usdt) && usdt.TotalBalance == 2500, "the futures balance");
        var order = Place("BTC_USDT.usdt", Side.Buy, 141.4, 10);
        fixture.Server.Fill(order.Id, 4, 141.4);
        fixture.Server.Fill(order.Id, 6, 141.4);
        fixture.WaitFor(() => fixture.FuturesAccount.TryGetAssetBalances("USDT", out var usdt) && Math.Abs(usdt.TotalBalance - 2499.8586) < 1e-9, "the balance less the fees");
        fixture.FuturesAccount.TryGetAssetBalances("USDT", out var balance);
        Assert.Equal(2399.8586, balance.AvailableBalance, 9);

        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id)?.Quantity == 10, "the position");
        Core.Instance.ClosePosition(Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id));
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id) == null, "the position to close");
    }

    // Fault: a spot market order filled on the exchange but nothing was pushed (no trade reached the core) and no fill was
    // booked into the balances; then it filled at the pair's last trade (20), not against the book. It takes the asks
    // from the best: its trades and the new balances come over the stream, and the levels it took are gone from the book.
    [Fact]
    public void SpotMarketOrder_FillsAndBringsItsTradeAndBalances()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotUserTrades, "SOL_USDC") && fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotBalances, ""), "the signed channels");
        fixture.Server.SetSpotAccount("USDC", 1000);
        fixture.WaitFor(() => fixture.SpotAccount.TryGetAssetBalances("USDC", out var usdc) && usdc.TotalBalance == 1000, "the USDC balance");
        fixture.Server.Publish(GateIOWebsocketChannels.SpotOrderBook, "SOL_USDC", new JsonObject
        {
            ["t"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["s"] = "SOL_USDC", ["bids"] = new JsonArray(new JsonArray("19.5", "3")), ["asks"] = new JsonArray(new JsonArray("20.5", "1.5"), new JsonArray("21", "4"))
        });

        string BuyAtMarket(double quantity)
        {
            var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
            {
                Symbol = fixture.Private.BusinessObjects.GetSymbol("SOL_USDC"), Account = fixture.SpotAccount, Side = Side.Buy, OrderTypeId = OrderType.Market, Quantity = quantity, TimeInForce = TimeInForce.IOC
            });
            Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
            return placed.OrderId;
        }
        (Side, double, double)[] Trades(string orderId, int count)
        {
            fixture.WaitFor(() => fixture.Private.BusinessObjects.Trades.Count(t => t.OrderId == orderId) == count, "the trades");
            return fixture.Private.BusinessObjects.Trades.Where(t => t.OrderId == orderId).Select(t => (t.Side, t.Price, t.Quantity)).OrderBy(t => t.Price).ToArray();
        }

        Assert.Equal(new[] { (Side.Buy, 20.5, 1.5), (Side.Buy, 21d, 0.5) }, Trades(BuyAtMarket(2), 2));
        // 30.75 + 10.5 and the fee of 0.1 % paid in USDC, 2 SOL received
        fixture.WaitFor(() => fixture.SpotAccount.TryGetAssetBalances("USDC", out var usdc) && Math.Abs(usdc.TotalBalance - 958.70875) < 1e-9, "the USDC balance after the fill");
        fixture.WaitFor(() => fixture.SpotAccount.TryGetAssetBalances("SOL", out var sol) && sol.TotalBalance == 2, "the SOL balance after the fill");
        // The best ask was taken: the next buy fills at 21.
        Assert.Equal(new[] { (Side.Buy, 21d, 1d) }, Trades(BuyAtMarket(1), 1));
    }

    // Job: close position (the positions screen's close, which the vendor refused): a long contract position is closed by
    // a market order selling its whole size, reduce-only, as the part's private client sends it; its fill takes it away.
    [Fact]
    public void ClosePosition_SellsTheWholeLongAtMarket()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesPositions, "BTC_USDT"), "the user's futures channels");
        var order = Place("BTC_USDT.usdt", Side.Buy, 40000, 2);
        fixture.Server.Fill(order.Id, 2, 40000);
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id)?.Quantity == 2, "the position");
        var result = Core.Instance.ClosePosition(Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id));
        Assert.Equal(TradingOperationResultStatus.Success, result.Status);
        Assert.Equal(("sell", "market", 2d), fixture.Server.Orders.Where(o => o.Id == result.OrderId).Select(o => (o.Side, o.Type, o.Amount)).Single());
        fixture.WaitFor(() => Core.Instance.GetPositionById("BTC_USDT.usdt", fixture.Private.Id) == null, "the position to close");
    }

    // Fault: a futures order the exchange ends as "reduce_out" (snake case, not a member of the model) failed to read and stayed open.
    [Fact]
    public void FuturesOrderEndedAsReduceOut_LeavesTheCore()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesOrders, "BTC_USDT"), "the futures order channel");
        var order = Place("BTC_USDT.usdt", Side.Buy, 29000, 1);
        fixture.Server.Publish(GateIOWebsocketChannels.FuturesOrders, "BTC_USDT", new JsonArray(new JsonObject
        {
            ["id"] = long.Parse(order.Id), ["contract"] = "BTC_USDT", ["size"] = 1, ["left"] = 1, ["price"] = "29000", ["tif"] = "gtc",
            ["status"] = "finished", ["finish_as"] = "reduce_out", ["create_time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
        }));
        fixture.WaitFor(() => Core.Instance.GetOrderById(order.Id, fixture.Private.Id) == null, "the ended order to go");
        fixture.Server.CancelByExchange(order.Id);
    }

    // Job: orders history: finished spot and futures orders come back from the exchange as they ended.
    [Fact]
    public void OrdersHistory_HoldsFilledAndCancelledOrders()
    {
        var from = DateTime.UtcNow.AddMinutes(-1);
        var filled = Place("ETH_USDT", Side.Sell, 2500, 0.1);
        fixture.Server.Fill(filled.Id, 0.1, 2500);
        var cancelled = Place("BTC_USDT.usdt", Side.Buy, 30000, 2);
        Assert.Equal(TradingOperationResultStatus.Success, Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = cancelled }).Status);

        var history = fixture.Private.GetOrdersHistory(new OrdersHistoryRequestParameters { From = from, To = DateTime.UtcNow.AddMinutes(1), CancellationToken = CancellationToken.None });
        Assert.Equal((OrderStatus.Filled, 0.1, "ETH_USDT"), history.Where(h => h.Id == filled.Id).Select(h => (h.Status, h.FilledQuantity, h.Symbol.Id)).Single());
        Assert.Equal((OrderStatus.Cancelled, 2d, fixture.FuturesAccount), history.Where(h => h.Id == cancelled.Id).Select(h => (h.Status, h.TotalQuantity, (CryptoAccount)h.Account)).Single());
    }

    // Job: balance stream: spot and futures balance pushes reach their crypto accounts in the core.
    [Fact]
    public void BalancePushes_UpdateTheSpotAndFuturesAccounts()
    {
        fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotBalances, "") && fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesBalances, ""), "the balance channels");
        double spotUsdt = fixture.SpotAccount.Balances.Single(b => b.AssetId == "USDT").TotalBalance;
        fixture.Server.SetSpotAccount("BTC", 0.75, 0.25);
        fixture.Server.SetFuturesAccount(500, 500);
        fixture.WaitFor(() => fixture.SpotAccount.Balances.Any(b => b.AssetId == "BTC" && b.TotalBalance == 1), "the spot balance");
        fixture.WaitFor(() => fixture.FuturesAccount.Balances.Any(b => b.AssetId == "USDT" && b.TotalBalance == 500), "the futures balance");
        Assert.Equal((0.75, 0.25), fixture.SpotAccount.Balances.Where(b => b.AssetId == "BTC").Select(b => (b.AvailableBalance, b.ReservedBalance)).Single());
        // The futures push does not touch the spot account's USDT.
        Assert.Equal(spotUsdt, fixture.SpotAccount.Balances.Single(b => b.AssetId == "USDT").TotalBalance);
    }
}
