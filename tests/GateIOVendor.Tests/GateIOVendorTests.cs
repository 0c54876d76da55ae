using System.Text.Json.Nodes;
using GateIOVendor.API.REST.Models;
using GateIOVendor.API.Websocket;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;

namespace GateIOVendor.Tests;

[Collection(GateIOCollection.Name)]
public sealed class GateIOVendorTests
{
    private readonly GateIOFixture fixture;

    public GateIOVendorTests(GateIOFixture fixture) => this.fixture = fixture;

    [Fact]
    public void PublicConnection_ListsSpotPairsAndFuturesContracts()
    {
        Assert.Equal(ConnectionState.Connected, fixture.Public.State);
        var eth = fixture.Public.BusinessObjects.GetSymbol("ETH_USDT");
        Assert.Equal((SymbolType.Crypto, 0.01, 0.001, 0.001), (eth.SymbolType, eth.TickSize, eth.MinLot, eth.LotStep));
        var swap = fixture.Public.BusinessObjects.GetSymbol("BTC_USDT.usdt");
        Assert.Equal((SymbolType.Swap, 0.1, 0.0001), (swap.SymbolType, swap.TickSize, swap.LotSize));
    }

    [Fact]
    public void SpotPairWithoutAmountLimits_IsRead()
    {
        // The exchange sends null for an amount that has no limit.
        var pair = JsonConvert.DeserializeObject<GateIOSpotSymbol>(
            "{\"id\":\"NEW_USDT\",\"base\":\"NEW\",\"quote\":\"USDT\",\"min_base_amount\":null,\"max_base_amount\":null,\"max_quote_amount\":null,\"precision\":4,\"amount_precision\":2}");
        Assert.Equal(("NEW_USDT", 0d, 0d), (pair.Name, pair.MinBaseAmount, pair.MaxBaseAmount));
    }

    [Fact]
    public void PublicConnection_ListsBtcSettledContracts()
    {
        // An inverse contract: no quanto multiplier, so one contract a lot.
        var inverse = fixture.Public.BusinessObjects.GetSymbol("BTC_USD.btc");
        Assert.NotNull(inverse);
        Assert.Equal((SymbolType.Swap, 0.1, 1d), (inverse.SymbolType, inverse.TickSize, inverse.LotSize));
    }

    [Fact]
    public void SubscribedPairReceivesBookTickerTradesAndBook()
    {
        var eth = fixture.Public.BusinessObjects.GetSymbol("ETH_USDT");
        Quote quote = null;
        Last last = null;
        DOMQuote book = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        LastHandler onLast = (_, l) => last = l;
        Level2Handler onBook = (_, _, d) => book = d;
        eth.NewQuote += onQuote;
        eth.NewLast += onLast;
        eth.NewLevel2 += onBook;
        try
        {
            fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotBookTicker, "ETH_USDT") && fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotTrades, "ETH_USDT")
                                  && fixture.Server.IsSubscribed(GateIOWebsocketChannels.SpotOrderBook, "ETH_USDT"), "the subscriptions");
            long ms = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            fixture.Server.Publish(GateIOWebsocketChannels.SpotBookTicker, "ETH_USDT", new JsonObject { ["t"] = ms, ["s"] = "ETH_USDT", ["b"] = "2000.5", ["B"] = "3", ["a"] = "2001", ["A"] = "4" });
            fixture.Server.Publish(GateIOWebsocketChannels.SpotTrades, "ETH_USDT", new JsonObject { ["id"] = 7, ["create_time_ms"] = ms.ToString(), ["side"] = "sell", ["currency_pair"] = "ETH_USDT", ["amount"] = "2", ["price"] = "2000.75" });
            fixture.Server.Publish(GateIOWebsocketChannels.SpotOrderBook, "ETH_USDT", new JsonObject { ["t"] = ms, ["s"] = "ETH_USDT", ["bids"] = new JsonArray(new JsonArray("2000.5", "3")), ["asks"] = new JsonArray(new JsonArray("2001", "4"), new JsonArray("2002", "1")) });
            fixture.WaitFor(() => quote != null && last != null && book != null, "the quote, the trade and the book");

            Assert.Equal((2000.5, 3d, 2001d, 4d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((2000.75, 2d, AggressorFlag.Sell), (last.Price, last.Size, last.AggressorFlag));
            Assert.Equal(new[] { 2001d, 2002d }, book.Asks.Select(a => a.Price).ToArray());
        }
        finally
        {
            eth.NewQuote -= onQuote;
            eth.NewLast -= onLast;
            eth.NewLevel2 -= onBook;
        }
    }

    // Job: the day's statistics (the symbol's day bar, which the vendor never sent): a contract's quotes also take its
    // tickers channel, whose ticker becomes the day bar (high, low, volume, change, funding rate).
    [Fact]
    public void ContractTicker_BecomesTheDayBar()
    {
        var contract = fixture.Public.BusinessObjects.GetSymbol("BTC_USDT.usdt");
        DayBar bar = null;
        DayBarHandler onBar = (_, b) => bar = b;
        contract.NewDayBar += onBar;
        try
        {
            fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesTickers, "BTC_USDT"), "the tickers subscription");
            fixture.Server.Publish(GateIOWebsocketChannels.FuturesTickers, "BTC_USDT", new JsonArray(new JsonObject
            {
                ["contract"] = "BTC_USDT", ["last"] = "40100", ["change_percentage"] = "2.5", ["high_24h"] = "40500", ["low_24h"] = "39000",
                ["volume_24h_base"] = "120", ["volume_24h_quote"] = "4800000", ["funding_rate"] = "0.0001"
            }));
            fixture.WaitFor(() => bar != null, "the day bar");
            Assert.Equal((40500d, 39000d, 120d, 2.5, 0.0001), (contract.High, contract.Low, contract.Volume, bar.ChangePercentage, bar.FundingRate));
        }
        finally
        {
            contract.NewDayBar -= onBar;
        }
    }

    [Fact]
    public void LoadsMinuteCandlesAndTicksOldestFirst()
    {
        var btc = fixture.Public.BusinessObjects.GetSymbol("BTC_USDT");
        var bars = btc.GetHistory(Period.MIN1, GateIOFixture.HistoryStart, GateIOFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(2, bars.Length);
        Assert.Equal(GateIOFixture.HistoryStart, bars[0].TimeLeft);
        Assert.Equal((100d, 106d, 99d, 105d, 3d), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));

        var ticks = btc.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = GateIOFixture.HistoryStart,
            ToTime = GateIOFixture.HistoryStart.AddMinutes(1)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal(new[] { (100d, AggressorFlag.Buy), (105d, AggressorFlag.Sell) }, ticks.Select(t => (t.Price, t.AggressorFlag)).ToArray());
    }

    [Fact]
    public void PrivateConnection_BalancesAndSignedPlaceAndCancel()
    {
        int rejectedBefore = fixture.Server.RejectedSignatures;
        var usdt = fixture.SpotAccount.Balances.Single(b => b.AssetId == "USDT");
        // 900 available, 100 locked (other tests' spot fills move the available part).
        Assert.Equal((100d, 100d), (usdt.TotalBalance - usdt.AvailableBalance, usdt.ReservedBalance));

        var eth = fixture.Private.BusinessObjects.GetSymbol("ETH_USDT");
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = eth, Account = fixture.SpotAccount, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 1900, Quantity = 0.25, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var sent = fixture.Server.Orders.Single(o => o.Id == placed.OrderId);
        Assert.Equal(("buy", "limit", 1900d, 0.25), (sent.Side, sent.Type, sent.Price, sent.Amount));
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) != null, "the order");

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.False(sent.Open);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) == null, "the order to leave");
        Assert.Equal(rejectedBefore, fixture.Server.RejectedSignatures);
    }

    // Job: modify order: a spot order's price and amount are amended (one PATCH each) and the core's order follows.
    [Fact]
    public void ModifyOrder_AmendsASpotOrdersPriceAndAmount()
    {
        var order = Place(fixture, "ETH_USDT", Side.Buy, 1900, 0.25);
        var result = Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(order) { Price = 1950, Quantity = 0.4 });
        Assert.Equal(TradingOperationResultStatus.Success, result.Status);
        var sent = fixture.Server.Orders.Single(o => o.Id == order.Id);
        Assert.Equal((1950d, 0.4), (sent.Price, sent.Amount));
        fixture.WaitFor(() => order.Price == 1950 && order.TotalQuantity == 0.4, "the amended order");
        Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
    }

    // Error path: the exchange refuses an amount not above the filled part; its message is returned, the order stays.
    [Fact]
    public void ModifyOrder_RefusedByTheExchange_ReturnsItsMessage()
    {
        var order = Place(fixture, "ETH_USDT", Side.Buy, 1850, 0.5);
        fixture.Server.Fill(order.Id, 0.3, 1850);
        fixture.WaitFor(() => order.FilledQuantity == 0.3, "the partial fill");
        var result = Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(order) { Quantity = 0.2 });
        Assert.Equal(TradingOperationResultStatus.Failure, result.Status);
        Assert.Contains("INVALID_PARAM_VALUE", result.Message);
        Assert.Equal(0.5, fixture.Server.Orders.Single(o => o.Id == order.Id).Amount);
        Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
    }

    /// <summary>Places a limit order through the core and waits for it to be working there.</summary>
    internal static Order Place(GateIOFixture fixture, string symbolId, Side side, double price, double quantity)
    {
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = fixture.Private.BusinessObjects.GetSymbol(symbolId), Account = symbolId.EndsWith(".usdt") ? fixture.FuturesAccount : fixture.SpotAccount,
            Side = side, OrderTypeId = OrderType.Limit, Price = price, Quantity = quantity, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) != null, "the order");
        return Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id);
    }

    [Fact]
    public void WrongSecretIsRefusedWithTheExchangesMessage()
    {
        var result = BehindGuardGateIOVendor.CreateConnection(GateIOFixture.ApiKey, "other", "pass").Connect();
        Assert.False(result.Success);
        Assert.Contains("INVALID_SIGNATURE", result.Message);
    }
}

[Collection(GateIOCollection.Name)]
public sealed class GateIOFuturesTests
{
    private readonly GateIOFixture fixture;

    public GateIOFuturesTests(GateIOFixture fixture) => this.fixture = fixture;

    [Fact]
    public void Contract_QuotesFromItsSettleStream_AndSellsWithANegativeSize()
    {
        var contract = fixture.Private.BusinessObjects.GetSymbol("BTC_USDT.usdt");
        Quote quote = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        contract.NewQuote += onQuote;
        try
        {
            fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesBookTicker, "BTC_USDT"), "the futures subscription");
            fixture.Server.Publish(GateIOWebsocketChannels.FuturesBookTicker, "BTC_USDT", new JsonObject { ["t"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["s"] = "BTC_USDT", ["b"] = "40000.1", ["B"] = 5, ["a"] = "40000.2", ["A"] = 7 });
            fixture.WaitFor(() => quote != null, "the futures quote");
            Assert.Equal((40000.1, 5d, 40000.2, 7d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
        }
        finally
        {
            contract.NewQuote -= onQuote;
        }

        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = contract, Account = fixture.FuturesAccount, Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 41000, Quantity = 3, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var sent = fixture.Server.Orders.Single(o => o.Id == placed.OrderId);
        Assert.Equal(("futures", "BTC_USDT", "sell", 3d), (sent.Market, sent.Symbol, sent.Side, sent.Amount));
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) != null, "the order");
        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.False(sent.Open);
    }

    // Branch: a contract's order book sends its levels as {p, s} objects (a pair's as [price, amount] rows).
    [Fact]
    public void ContractOrderBook_ReadsItsObjectLevels()
    {
        var contract = fixture.Public.BusinessObjects.GetSymbol("BTC_USDT.usdt");
        DOMQuote book = null;
        Level2Handler onBook = (_, _, d) => book = d;
        contract.NewLevel2 += onBook;
        try
        {
            fixture.WaitFor(() => fixture.Server.IsSubscribed(GateIOWebsocketChannels.FuturesOrderBook, "BTC_USDT"), "the futures order book subscription");
            fixture.Server.Publish(GateIOWebsocketChannels.FuturesOrderBook, "BTC_USDT", new JsonObject
            {
                ["t"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(), ["contract"] = "BTC_USDT", ["id"] = 1,
                ["bids"] = new JsonArray(new JsonObject { ["p"] = "39999.9", ["s"] = 12 }), ["asks"] = new JsonArray(new JsonObject { ["p"] = "40000.1", ["s"] = 8 })
            });
            fixture.WaitFor(() => book != null, "the futures book");
            Assert.Equal((39999.9, 12d, 40000.1, 8d), (book.Bids.Single().Price, book.Bids.Single().Size, book.Asks.Single().Price, book.Asks.Single().Size));
        }
        finally
        {
            contract.NewLevel2 -= onBook;
        }
    }

    // Branch: a contract is amended in one PUT, its sell size kept negative (the exchange refuses a changed side).
    [Fact]
    public void ModifyOrder_AmendsAContractKeepingItsSide()
    {
        var order = GateIOVendorTests.Place(fixture, "BTC_USDT.usdt", Side.Sell, 42000, 2);
        var result = Core.Instance.ModifyOrder(new ModifyOrderRequestParameters(order) { Price = 42500, Quantity = 5 });
        Assert.Equal(TradingOperationResultStatus.Success, result.Status);
        var sent = fixture.Server.Orders.Single(o => o.Id == order.Id);
        Assert.Equal(("sell", 42500d, 5d), (sent.Side, sent.Price, sent.Amount));
        Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = order });
    }

    [Fact]
    public void DemoMode_ConnectsTheTestnetsUsdtFuturesOnly()
    {
        var demo = BehindGuardGateIOVendor.CreateConnection(GateIOFixture.ApiKey, GateIOFixture.Secret, "pass", TradingPlatform.BusinessLayer.Integration.Vendor.CONNECTION_DEMO);
        var result = demo.Connect();
        try
        {
            Assert.True(result.Success, result.Message);
            Assert.Equal(new[] { "BTC_USDT.usdt" }, demo.BusinessObjects.Symbols.Select(s => s.Id).ToArray());
        }
        finally
        {
            demo.Disconnect();
        }
    }
}
