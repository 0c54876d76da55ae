using System.Text.Json.Nodes;
using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Tests;

[Collection(KuCoinCollection.Name)]
public sealed class KuCoinVendorTests
{
    private readonly KuCoinFixture fixture;

    public KuCoinVendorTests(KuCoinFixture fixture) => this.fixture = fixture;

    [Fact]
    public void PublicConnection_ListsTheSpotSymbols()
    {
        Assert.Equal(ConnectionState.Connected, fixture.Public.State);
        var btc = fixture.Public.BusinessObjects.GetSymbol("BTC-USDT");
        Assert.Equal(SymbolType.Crypto, btc.SymbolType);
        Assert.Equal((0.1, 0.00001, 0.00000001), (btc.TickSize, btc.MinLot, btc.LotStep));
        Assert.Equal(new[] { "BTC-USDT", "ETH-USDT", "XBTMH25", "XBTUSDTM" }, fixture.Public.BusinessObjects.Symbols.Select(s => s.Id).OrderBy(s => s, StringComparer.Ordinal).ToArray());
    }

    [Fact]
    public void FuturesMarket_ContractsTheirTickerFeedAndKlines()
    {
        var perpetual = fixture.Public.BusinessObjects.GetSymbol("XBTUSDTM");
        var dated = fixture.Public.BusinessObjects.GetSymbol("XBTMH25");
        Assert.Equal((SymbolType.Crypto, 0.001), (perpetual.SymbolType, perpetual.LotSize));
        Assert.Equal((SymbolType.Futures, 1d), (dated.SymbolType, dated.LotSize)); // the lot is the multiplier's absolute value

        Quote quote = null;
        QuoteHandler onQuote = (_, q) => quote = q;
        perpetual.NewQuote += onQuote;
        try
        {
            fixture.WaitFor(() => fixture.Server.IsSubscribed("/contractMarket/tickerV2:XBTUSDTM"), "the futures subscription");
            fixture.Server.Publish("/contractMarket/tickerV2:XBTUSDTM", "tickerV2", new JsonObject { ["bestBidPrice"] = "40000.1", ["bestBidSize"] = 5, ["bestAskPrice"] = "40000.2", ["bestAskSize"] = 7, ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() * 1_000_000 });
            fixture.WaitFor(() => quote != null, "the futures quote");
            Assert.Equal((40000.1, 5d, 40000.2, 7d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
        }
        finally
        {
            perpetual.NewQuote -= onQuote;
        }

        var bar = perpetual.GetHistory(Period.MIN1, KuCoinFixture.HistoryStart, KuCoinFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().Single();
        Assert.Equal((40000d, 40200d, 39900d, 40100d, 12d), (bar.Open, bar.High, bar.Low, bar.Close, bar.Volume));
    }

    [Fact]
    public void SubscribedSymbolReceivesQuoteBookAndTradeOverTheTokenFeed()
    {
        var eth = fixture.Public.BusinessObjects.GetSymbol("ETH-USDT");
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
            fixture.WaitFor(() => fixture.Server.IsSubscribed("/market/ticker:ETH-USDT") && fixture.Server.IsSubscribed("/market/match:ETH-USDT")
                                  && fixture.Server.IsSubscribed("/spotMarket/level2Depth5:ETH-USDT"), "the subscriptions");
            long ms = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            fixture.Server.Publish("/market/ticker:ETH-USDT", "trade.ticker", new JsonObject { ["bestBid"] = "2000.5", ["bestBidSize"] = "3", ["bestAsk"] = "2001", ["bestAskSize"] = "4", ["price"] = "2000.7", ["size"] = "1", ["time"] = ms });
            fixture.Server.Publish("/market/match:ETH-USDT", "trade.l3match", new JsonObject { ["price"] = "2000.75", ["size"] = "2", ["side"] = "buy", ["time"] = ms * 1_000_000 });
            fixture.Server.Publish("/spotMarket/level2Depth5:ETH-USDT", "level2", new JsonObject { ["bids"] = new JsonArray(new JsonArray("2000.5", "3")), ["asks"] = new JsonArray(new JsonArray("2001", "4"), new JsonArray("2002", "1")), ["timestamp"] = ms });
            fixture.WaitFor(() => quote != null && last != null && book != null, "the quote, the trade and the book");

            Assert.Equal((2000.5, 3d, 2001d, 4d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.Equal((2000.75, 2d, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));
            Assert.Equal(new[] { 2001d, 2002d }, book.Asks.Select(a => a.Price).ToArray());
        }
        finally
        {
            eth.NewQuote -= onQuote;
            eth.NewLast -= onLast;
            eth.NewLevel2 -= onBook;
        }
    }

    [Fact]
    public void LoadsMinuteCandlesOldestFirstAndTicksOfTheRange()
    {
        var btc = fixture.Public.BusinessObjects.GetSymbol("BTC-USDT");
        var bars = btc.GetHistory(Period.MIN1, KuCoinFixture.HistoryStart, KuCoinFixture.HistoryStart.AddMinutes(5)).Cast<HistoryItemBar>().ToArray();
        Assert.Equal(2, bars.Length);
        Assert.Equal(KuCoinFixture.HistoryStart, bars[0].TimeLeft);
        Assert.Equal((100d, 106d, 99d, 105d, 3d), (bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));

        var ticks = btc.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = KuCoinFixture.HistoryStart.AddSeconds(30),
            ToTime = KuCoinFixture.HistoryStart.AddMinutes(1)
        }).Cast<HistoryItemLast>().ToArray();
        Assert.Equal((105d, 2d, AggressorFlag.Sell), (ticks.Single().Price, ticks.Single().Volume, ticks.Single().AggressorFlag));
    }

    [Fact]
    public void PrivateConnection_TradeBalances_PlacesAndCancelsAnOrder()
    {
        int rejectedBefore = fixture.Server.RejectedSignatures;
        var balances = fixture.Private.Vendor.GetCryptoAssetBalances(CancellationToken.None);
        var btcBalance = balances.Single(b => b.AssetId == "BTC");
        Assert.Equal((0.5, 0.4, 0.1), (btcBalance.TotalBalance, btcBalance.AvailableBalance, btcBalance.ReservedBalance));
        // The funding ("main") account is not a trade balance; the trade account is set anew, as other tests' spot fills are booked into it.
        fixture.WaitFor(() => fixture.Server.IsSubscribed("/account/balance"), "the balance topic");
        fixture.Server.SetAccount("USDT", "trade", 1000);
        fixture.WaitFor(() => fixture.Private.Vendor.GetCryptoAssetBalances(CancellationToken.None).Single(b => b.AssetId == "USDT").TotalBalance == 1000, "the USDT trade balance alone");

        var account = fixture.Private.BusinessObjects.Accounts.Single();
        var btc = fixture.Private.BusinessObjects.GetSymbol("BTC-USDT");
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = btc, Account = account, Side = Side.Buy, OrderTypeId = OrderType.Limit, Price = 90, Quantity = 0.25, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        var sent = fixture.Server.Orders.Single(o => o.Id == placed.OrderId);
        Assert.Equal(("buy", "limit", 90d, 0.25), (sent.Side, sent.Type, sent.Price, sent.Size));
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) != null, "the order");

        var cancelled = Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) });
        Assert.Equal(TradingOperationResultStatus.Success, cancelled.Status);
        Assert.False(sent.Active);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) == null, "the order to leave");
        Assert.Equal(rejectedBefore, fixture.Server.RejectedSignatures);
    }

    // Job: working orders: an order resting at the exchange is a working order of a connection made later (/api/v1/orders).
    [Fact]
    public void WorkingOrdersAtTheExchange_AreLoadedOnConnect()
    {
        var btc = fixture.Private.BusinessObjects.GetSymbol("BTC-USDT");
        var placed = Core.Instance.PlaceOrder(new PlaceOrderRequestParameters
        {
            Symbol = btc, Account = fixture.Private.BusinessObjects.Accounts.Single(), Side = Side.Sell, OrderTypeId = OrderType.Limit, Price = 120, Quantity = 0.2, TimeInForce = TimeInForce.GTC
        });
        Assert.Equal(TradingOperationResultStatus.Success, placed.Status);
        fixture.WaitFor(() => Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) != null, "the order");
        var later = BehindGuardKuCoinVendor.CreateConnection(fixture.Server.HttpUrl, string.Empty, KuCoinFixture.ApiKey, KuCoinFixture.Secret, KuCoinFixture.Passphrase);
        try
        {
            Assert.True(later.Connect().Success);
            var order = later.Vendor.GetPendingOrders(CancellationToken.None).Single(o => o.OrderId == placed.OrderId);
            Assert.Equal((Side.Sell, OrderType.Limit, 120d, 0.2), (order.Side, order.OrderTypeId, order.Price, order.TotalQuantity));
        }
        finally
        {
            later.Disconnect();
            Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = Core.Instance.GetOrderById(placed.OrderId, fixture.Private.Id) });
        }
    }

    [Fact]
    public void WrongPassphraseIsRefusedWithTheExchangesMessage()
    {
        var result = BehindGuardKuCoinVendor.CreateConnection(fixture.Server.HttpUrl, string.Empty, KuCoinFixture.ApiKey, KuCoinFixture.Secret, "other").Connect();
        Assert.False(result.Success);
        Assert.Contains("400005", result.Message);
    }
}
