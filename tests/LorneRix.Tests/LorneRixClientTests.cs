using LorneRix.API.REST.Models;
using T4Proto.V1.Common;
using T4Proto.V1.Market;
using T4Proto.V1.Orderrouting;
using TradingPlatform.BusinessLayer;
using OrderStatus = TradingPlatform.BusinessLayer.OrderStatus;

namespace LorneRix.Tests;

[Collection(BrokerCollection.Name)]
public sealed class LorneRixClientTests
{
    private readonly BrokerFixture fixture;

    public LorneRixClientTests(BrokerFixture fixture) => this.fixture = fixture;

    private ValvatixClient Connect()
    {
        var client = fixture.Connect(out var error);
        Assert.True(client is not null, error);
        return client;
    }

    private ValvatixSymbol Es(ValvatixClient client)
    {
        var symbol = client.GetSymbol("CME", "ES", BrokerFixture.Es, CancellationToken.None, out var error);
        Assert.True(symbol is not null, error);
        return symbol;
    }

    [Fact]
    public void Connect_ListsExchanges_SearchesAndResolvesSymbols()
    {
        var client = Connect();
        try
        {
            var exchanges = client.GetExchanges(CancellationToken.None, out var error).Select(e => e.Id).ToList();
            Assert.Null(error);
            Assert.Equal(new[] { "CME", "CBOT" }, exchanges);

            var hits = client.GetSymbols("CME", "ES", CancellationToken.None, out error).ToList();
            Assert.Null(error);
            Assert.Equal(2, hits.Count);
            Assert.All(hits, h => Assert.Equal(ValvatixSymbolType.Future, h.SymbolType));
            var march = hits.Single(h => h.ExpiryDateCode == 20250300);

            // A search hit resolves to the full definition under the same id (exchange, contract and market).
            var symbol = client.GetSymbol(march.ExchangeID, march.ContractID, march.MarketID, CancellationToken.None, out error);
            Assert.Null(error);
            Assert.Equal(march.Id, symbol.Id);
            Assert.Equal(0.25, symbol.MinPriceIncrement);
            Assert.Equal(12.5, symbol.TickValue);
            Assert.Equal(march.Id, ValvatixSymbol.CreateID("CME", "ES", BrokerFixture.Es));

            Assert.Null(client.GetSymbol("CME", "ES", "no such market", CancellationToken.None, out error));
            Assert.Contains("Market not found", error);
        }
        finally { client.Close(); }
    }

    [Fact]
    public void Connect_WithWrongPassword_IsRefusedWithTheBrokersMessage()
    {
        var client = new ValvatixClient(BrokerFixture.Firm, BrokerFixture.User, "wrong", ValvatixEnvironment.Demo());
        Assert.False(client.TestConnection(CancellationToken.None, out var error));
        Assert.Equal("Invalid firm, user name or password", error);
        client.Close();
    }

    [Fact]
    public void MarketData_BookSnapshotThenUpdates_QuotesAndTrades()
    {
        var client = Connect();
        try
        {
            var symbol = Es(client);
            fixture.ResetBook();
            var quotes = new List<MarketDataPriceLevel>();
            var snapshots = new List<MarketDepth>();
            var updates = new List<MarketDepth>();
            var trades = new List<MarketDepthTrade>();
            var highLows = new List<MarketDataSessionStanding>();
            client.Subscribe((ValvatixSymbol s, MarketDataPriceLevel q) => { lock (quotes) quotes.Add(q); });
            client.Subscribe(new ValvatixDomHandler((s, d) => { lock (snapshots) snapshots.Add(d); }));
            client.Subscribe(new ValvatixLevel2Handler((s, d) => { lock (updates) updates.Add(d); }));
            client.Subscribe((ValvatixSymbol s, MarketDepthTrade t, DateTime time) => { lock (trades) trades.Add(t); });
            client.Subscribe((ValvatixSymbol s, MarketDataSessionStanding st, DateTime time) => { lock (highLows) highLows.Add(st); });
            client.OnMarketDataNoChange();

            // The broker sends the book once, on the first subscription: the quote comes from the next book (subscribed
            // together, the book could come before the quote type was added, and no quote followed).
            client.Subscribe(symbol, SubscribeQuoteType.Level2);
            BrokerFixture.WaitFor(() => { lock (snapshots) return snapshots.Count > 0; }, "the book snapshot");
            Assert.Equal(2, snapshots[0].Bids.Count);
            client.Subscribe(symbol, SubscribeQuoteType.Quote);
            client.Subscribe(symbol, SubscribeQuoteType.Last);

            Assert.True(fixture.Server.PublishDepth(BrokerFixture.Es, new[] { (5000.25m, 1) }, new[] { (5000.50m, 6) }) > 0);
            BrokerFixture.WaitFor(() => { lock (updates) lock (quotes) return updates.Count > 0 && quotes.Count > 0; }, "a book update");
            Assert.Equal(5000.25m, ValvatixConverters.ToDecimal(updates[0].Bids[0].Price));
            var first = quotes.First();
            Assert.Equal((5000.25, 1d, 5000.50, 6d), (first.Bid, first.BidSize, first.Ask, first.AskSize));

            fixture.Server.PublishTrade(BrokerFixture.Es, 5000.50m, 4, BidOffer.Offer);
            BrokerFixture.WaitFor(() => { lock (trades) return trades.Count > 0; }, "a trade");
            Assert.Equal(4, trades[0].LastTradeVolume);
            Assert.Equal(AggressorFlag.Buy, ValvatixTypeConverters.ToAggressorFlag(trades[0].AtBidOrOffer));

            fixture.Server.PublishHighLow(BrokerFixture.Es, 4990m, 5010.25m, 4980.5m);
            BrokerFixture.WaitFor(() => { lock (highLows) return highLows.Count > 0; }, "the session high/low");
            Assert.Equal((4990d, 5010.25d, 4980.5d), (highLows[0].Open.Value, highLows[0].High.Value, highLows[0].Low.Value));

            // After unsubscribing the broker sends the market no more.
            client.Unsubscribe(symbol);
            BrokerFixture.WaitFor(() => fixture.Server.PublishTrade(BrokerFixture.Es, 5000m, 1, BidOffer.Bid) == 0, "the unsubscription");
        }
        finally { client.Close(); }
    }

    [Fact]
    public void History_MinuteBarsAndTicks_InCentralTime()
    {
        var client = Connect();
        try
        {
            var symbol = Es(client);
            var from = BrokerFixture.HistoryStartCst;
            var to = from.AddMinutes(15);

            var bars = client.GetCandles(symbol, from, to, new HistoryAggregationTime(Period.MIN1), CancellationToken.None, out var error).ToList();
            Assert.Null(error);
            Assert.Equal(new[] { from, from.AddMinutes(1), from.AddMinutes(10) }, bars.Select(b => b.time));
            Assert.Equal(("5000.00", "5001.00", "5000.00", "5001.00", 3), (bars[0].openPrice, bars[0].highPrice, bars[0].lowPrice, bars[0].closePrice, bars[0].volume));

            var ticks = client.GetTrades(symbol, from, from.AddMinutes(5), CancellationToken.None, out error).ToList();
            Assert.Null(error);
            Assert.Equal(3, ticks.Count);
            Assert.Equal(ValvatixAggressorSide.Sell, ticks[1].aggressorSide);
            Assert.Equal(5001.0, ValvatixConverters.ToPrice(ticks[1].tradePrice));

            // Central time 09:00 on a January day is 15:00 UTC.
            Assert.Equal(new DateTime(2025, 1, 6, 15, 0, 0), ValvatixTimeUtil.ConvertCSTtoUTC(from));
        }
        finally { client.Close(); }
    }

    [Fact]
    public void Trading_LimitOrderWorksWithItsTag_IsRevised_ThenPulled()
    {
        var client = Connect();
        try
        {
            var symbol = Es(client);
            var responses = new List<ValvatixOrderResponse>();
            client.Subscribe((ValvatixOrderResponse o) => { lock (responses) responses.Add(o); });

            var tag = DateTime.UtcNow.Ticks.ToString();
            var order = new OrderSubmit.Types.Order
            {
                BuySell = BuySell.Buy, PriceType = T4Proto.V1.Common.PriceType.Limit, TimeType = ValvatixTypeConverters.ToTimeType(TimeInForce.GoodTillCancel),
                Volume = 2, LimitPrice = ValvatixConverters.ToProtoPrice(4995.5m), Tag = tag
            };
            var takeProfit = new OrderSubmit.Types.Order { BuySell = BuySell.Sell, PriceType = T4Proto.V1.Common.PriceType.Limit, LimitPrice = ValvatixConverters.ToProtoPrice(2.5m), ActivationType = ActivationType.Hold };
            var stopLoss = new OrderSubmit.Types.Order { BuySell = BuySell.Sell, PriceType = T4Proto.V1.Common.PriceType.StopMarket, StopPrice = ValvatixConverters.ToProtoPrice(-1.25m), ActivationType = ActivationType.Hold };
            Assert.True(client.PlaceOrder(symbol, "ACC1", out var error, order, takeProfit, stopLoss), error);

            BrokerFixture.WaitFor(() => { lock (responses) return responses.Count > 0; }, "the order update");
            var working = responses[0];
            Assert.Equal(tag, working.Tag);
            Assert.Equal(OrderStatus.Opened, working.OrderStatus);
            Assert.Equal(OrderType.Limit, working.OrderTypeId);
            Assert.Equal((4995.5, 2d, Side.Buy), (working.LimitPrice.Value, working.TotalQuantity, working.Side));
            // The held take-profit and stop-loss legs are linked with it.
            Assert.True(working.HasSlTp);
            Assert.Equal(3, working.LinkedOrders.Length);
            Assert.True(client.OrdersProvider.TryGet(working.OrderId, out _));

            var revise = new OrderRevise.Types.Revise { UniqueId = working.OrderId, Volume = 1, LimitPrice = ValvatixConverters.ToProtoPrice(4996m) };
            Assert.True(client.PlaceOrder(symbol, "ACC1", revise, out error), error);
            BrokerFixture.WaitFor(() => { lock (responses) return responses.Count > 1; }, "the revision");
            Assert.Equal((4996d, 1d, OrderStatus.Opened), (responses[1].LimitPrice.Value, responses[1].TotalQuantity, responses[1].OrderStatus));

            Assert.True(client.CancelOrder(symbol, "ACC1", new OrderPull.Types.Pull { UniqueId = working.OrderId }, out error), error);
            BrokerFixture.WaitFor(() => { lock (responses) return responses.Count > 2; }, "the pull");
            Assert.Equal(OrderStatus.Cancelled, responses[2].OrderStatus);
        }
        finally { client.Close(); }
    }

    [Fact]
    public void Trading_MarketOrderFills_IntoTradeAndPosition_OnTheAccount()
    {
        var client = Connect();
        try
        {
            BrokerFixture.WaitFor(() => client.AccountsProvider.GetAll().Any(a => a.Balance > 0), "the account's figures");
            var account = client.AccountsProvider.GetAll().Single();
            Assert.Equal(("ACC1", "Demo account", 50000d), (account.Id, account.Name, account.Balance));

            var symbol = Es(client);
            fixture.ResetBook();
            var fills = new List<ValvatixTrade>();
            var positions = new List<ValvatixPosition>();
            var orders = new List<ValvatixOrderResponse>();
            client.Subscribe((ValvatixTrade t) => { lock (fills) fills.Add(t); });
            client.Subscribe((ValvatixPosition p) => { lock (positions) positions.Add(p); });
            client.Subscribe((ValvatixOrderResponse o) => { lock (orders) orders.Add(o); });

            var order = new OrderSubmit.Types.Order { BuySell = BuySell.Sell, PriceType = T4Proto.V1.Common.PriceType.Market, Volume = 3, Tag = "m1" };
            Assert.True(client.PlaceOrder(symbol, "ACC1", out var error, order), error);

            BrokerFixture.WaitFor(() => { lock (positions) return positions.Count > 0; }, "the position");
            Assert.Equal(OrderStatus.Filled, orders.Distinct().Single().OrderStatus);
            var fill = fills.Single();
            Assert.Equal((symbol.Id, 3d, Side.Sell), (fill.SymbolId, fill.Quantity, fill.Side));
            var position = positions.Single();
            Assert.Equal((symbol.Id, Side.Sell, 3d, fill.Price.Value), (position.SymbolId, position.Side, position.Quantity, position.OpenPrice));
            Assert.True(client.PositionsProvider.TryGet(position.PositionId, out _));

            // Closing: the Flatten order leaves no quantity.
            Assert.True(client.PlaceOrder(symbol, "ACC1", out error, new OrderSubmit.Types.Order { PriceType = T4Proto.V1.Common.PriceType.Flatten }), error);
            BrokerFixture.WaitFor(() => { lock (positions) return positions.Count > 1; }, "the flat position");
            Assert.Equal(0, positions[1].Quantity);
        }
        finally { client.Close(); }
    }

    [Fact]
    public void Trading_MarketOrderFillsInSteps_TheOrderCarriesEachFill()
    {
        var client = Connect();
        try
        {
            var symbol = Es(client);
            fixture.ResetBook();
            var states = new List<(OrderStatus, double, double?)>();
            var fills = new List<(double, double?)>();
            var positions = new List<double>();
            client.Subscribe((ValvatixOrderResponse o) => { lock (states) states.Add((o.OrderStatus, o.FilledQuantity, o.Price)); });
            client.Subscribe((ValvatixTrade t) => { lock (fills) fills.Add((t.Quantity, t.Price)); });
            client.Subscribe((ValvatixPosition p) => { lock (positions) positions.Add(p.Quantity); });

            // 3 bought against 2 at the best offer and 1 at the next: the order is working with 2 filled, then filled.
            var order = new OrderSubmit.Types.Order { BuySell = BuySell.Buy, PriceType = T4Proto.V1.Common.PriceType.Market, Volume = 3, Tag = "m2" };
            Assert.True(client.PlaceOrder(symbol, "ACC1", out var error, order), error);
            BrokerFixture.WaitFor(() => { lock (positions) return positions.Count > 0; }, "the position");
            Assert.Equal(new (OrderStatus, double, double?)[] { (OrderStatus.Opened, 0, null), (OrderStatus.Opened, 2, 5000.25), (OrderStatus.Filled, 3, 5000.5) }, states);
            Assert.Equal(new (double, double?)[] { (2, 5000.25), (1, 5000.5) }, fills);
            Assert.Equal(3, positions.Single());

            Assert.True(client.PlaceOrder(symbol, "ACC1", out error, new OrderSubmit.Types.Order { PriceType = T4Proto.V1.Common.PriceType.Flatten }), error);
            BrokerFixture.WaitFor(() => { lock (positions) return positions.Count > 1; }, "the flat position");
        }
        finally { client.Close(); }
    }

    [Fact]
    public void Position_PnL_IsTheBrokersValueAtTheBook()
    {
        var client = Connect();
        try
        {
            var symbol = Es(client);
            fixture.ResetBook();
            var positions = new List<ValvatixPosition>();
            client.Subscribe((ValvatixPosition p) => { lock (positions) positions.Add(p); });

            // Bought 3 for 15001.00 (2 at 5000.25, 1 at 5000.50), valued at the best bid: 3 x 5000.00 is 1.00 less, 4 ticks
            // of 12.50; at a bid of 5001.00 it is 2.00 more.
            var order = new OrderSubmit.Types.Order { BuySell = BuySell.Buy, PriceType = T4Proto.V1.Common.PriceType.Market, Volume = 3, Tag = "m3" };
            Assert.True(client.PlaceOrder(symbol, "ACC1", out var error, order), error);
            BrokerFixture.WaitFor(() => { lock (positions) return positions.Count > 0; }, "the position");
            var position = positions[0];
            BrokerFixture.WaitFor(() => position.UPL == -50, "the position's P/L");
            fixture.Server.PublishDepth(BrokerFixture.Es, new[] { (5001.00m, 3) }, new[] { (5001.25m, 2) });
            BrokerFixture.WaitFor(() => position.UPL == 100, "the P/L at the new book");

            Assert.True(client.PlaceOrder(symbol, "ACC1", out error, new OrderSubmit.Types.Order { PriceType = T4Proto.V1.Common.PriceType.Flatten }), error);
            BrokerFixture.WaitFor(() => { lock (positions) return positions.Count > 1; }, "the flat position");
        }
        finally { client.Close(); }
    }
}
