using Trade = BellaVioServer.Trade;
using BellaVioServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace BellaVio.Tests;

[Collection(BackEndCollection.Name)]
public sealed class BellaVioTests
{
    private readonly BackEndFixture fixture;

    public BellaVioTests(BackEndFixture fixture) => this.fixture = fixture;

    [Fact]
    public void Connects_ListsTheGroupsFuturesWithTheirDefinitions_WrongPasswordRefused()
    {
        var symbols = fixture.Vendor.GetSymbols(CancellationToken.None);

        Assert.Equal(new[] { "CME:ESH7", "CME:ESM7" }, symbols.Select(s => s.Id).ToArray());
        var es = symbols[0];
        Assert.Equal(("ESH7", "CME", "ES", SymbolType.Futures, "USD"), (es.Name, es.ExchangeId, es.Root, es.SymbolType, es.QuotingCurrencyAssetID));
        Assert.Equal(new DateTime(2027, 3, 19), es.ExpirationDate);
        Assert.Contains(fixture.Received<MessageExchange>(), e => e.Id == "CME");
        Assert.Contains(fixture.Received<MessageAsset>(), a => a.Id == "USD");

        var refused = fixture.Create(BackEndFixture.AccessKey, "wrong").Connect(new ConnectRequestParameters(new List<SettingItem>()));
        Assert.Equal(ConnectionState.Fail, refused.State);
    }

    [Fact]
    public void ConnectWithAnUpdateRateCap_SendsTheCapAfterLogin()
    {
        var settings = new NativeClient.ClientSettings(BackEndFixture.AccessKey, BackEndFixture.Password, "127.0.0.1", "endpoint", "demo-account", fixture.Server.Port, false) { MaxUpdatesPerSecond = 3 };
        var vendor = new NativeClient.TraderVendor(new NativeClient.Client(settings));
        Assert.Equal(ConnectionState.Connected, vendor.Connect(new ConnectRequestParameters(new List<SettingItem>())).State);
        vendor.Disconnect();
        Assert.Equal(3, fixture.Server.MaxUpdatesPerSecond);
    }

    [Fact]
    public void SearchAndFutureContracts_IncludeTheSpreadAsASpreadContract()
    {
        var found = fixture.Vendor.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "ESM" });
        Assert.Equal(new[] { "CME:ESH7-ESM7", "CME:ESM7" }, found.Select(f => f.Id).OrderBy(i => i, StringComparer.Ordinal));

        var contracts = fixture.Vendor.GetFutureContracts(new GetFutureContractsRequestParameters { Root = "ES", ExchangeId = "CME" });
        Assert.Equal(3, contracts.Count);
        Assert.Equal(FutureContractType.CSpread, contracts.Single(c => c.Id == "CME:ESH7-ESM7").FutureContractType);
        Assert.Equal(FutureContractType.Calendar, contracts.Single(c => c.Id == "CME:ESH7").FutureContractType);
    }

    [Fact]
    public void OptionSeriesAndStrikes_EachSeriesStrikesAreHandedOutOnce()
    {
        var serie = Assert.Single(fixture.Vendor.GetOptionSeries(new GetOptionSeriesRequestParameters { UnderlierId = "CME:ESH7", ExchangeId = "CME" }));
        Assert.Equal(("CME:ESH7{냪}EW1", new DateTime(2027, 3, 1)), (serie.Id, serie.ExpirationDate));

        var request = new GetStrikesRequestParameters { UnderlierId = "CME:ESH7", SerieId = serie.Id };
        var strikes = fixture.Vendor.GetStrikes(request).OrderBy(s => s.StrikePrice).ToArray();
        Assert.Equal(new[] { (4900d, OptionType.Put), (5000d, OptionType.Call) }, strikes.Select(s => (s.StrikePrice, s.OptionType)));
        Assert.All(strikes, s => Assert.Equal(SymbolType.Options, s.SymbolType));
        Assert.Empty(fixture.Vendor.GetStrikes(request));
    }

    [Fact]
    public async Task SubscribedSymbolReceivesQuotesDayBarDepthAndTrades()
    {
        const string id = "CME:ESH7";
        fixture.Vendor.SubscribeSymbol(new SubscribeQuotesParameters(id, SubscribeQuoteType.Quote));
        fixture.Vendor.SubscribeSymbol(new SubscribeQuotesParameters(id, SubscribeQuoteType.Level2));
        fixture.Vendor.SubscribeSymbol(new SubscribeQuotesParameters(id, SubscribeQuoteType.Last));
        try
        {
            fixture.WaitFor(() => fixture.Received<Quote>().Any() && fixture.Received<DOMQuote>().Any() && fixture.Received<DayBar>().Any(), "the quote, book and day bar");
            var quote = fixture.Received<Quote>().First();
            Assert.Equal((5000.25, 3d, 5000.5, 4d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            var book = fixture.Received<DOMQuote>().First();
            Assert.Equal(5000.25, book.Bids.Single().Price);
            Assert.Equal(5000.5, book.Asks.Single().Price);
            var day = fixture.Received<DayBar>().First();
            Assert.Equal((4990d, 5010d, 1200d), (day.Open, day.High, day.Volume));
            // Change 10.5 against the previous price 5000.5 - 10.5 = 4990.
            Assert.Equal(10.5 * 100 / 4990, day.ChangePercentage, 9);

            await fixture.Server.PublishTrade(id, new Trade(id, DateTime.UtcNow, 5000.75, 5, "SELL", "t9"));
            await fixture.Server.PublishDepth(id, new DepthRow("1", 2, 5000, 8));
            fixture.WaitFor(() => fixture.Received<Last>().Any(l => l.TradeId == "t9") && fixture.Received<Level2Quote>().Any(), "the trade and the depth change");
            var last = fixture.Received<Last>().Single(l => l.TradeId == "t9");
            Assert.Equal((5000.75, 5d, AggressorFlag.Sell), (last.Price, last.Size, last.AggressorFlag));
            var level = fixture.Received<Level2Quote>().Single();
            Assert.Equal((QuotePriceType.Bid, "{넀}_2", 5000d, 8d), (level.PriceType, level.Id, level.Price, level.Size));
        }
        finally
        {
            fixture.Vendor.UnSubscribeSymbol(new SubscribeQuotesParameters(id, SubscribeQuoteType.Quote));
            fixture.Vendor.UnSubscribeSymbol(new SubscribeQuotesParameters(id, SubscribeQuoteType.Level2));
            fixture.Vendor.UnSubscribeSymbol(new SubscribeQuotesParameters(id, SubscribeQuoteType.Last));
        }
        fixture.WaitFor(() => !fixture.Server.IsSubscribed(id, 0) && !fixture.Server.IsSubscribed(id, 1) && !fixture.Server.IsSubscribed(id, 2), "the unsubscriptions");
    }

    [Fact]
    public void LoadsTicks_TradesAtOneInstantGetStrictlyIncreasingTimes()
    {
        var from = BackEndFixture.HistoryStart;
        var ticks = fixture.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "CME:ESH7", Aggregation = new HistoryAggregationTick(HistoryType.Last), FromTime = from, ToTime = from.AddMinutes(1)
        }).Cast<HistoryItemLast>().ToArray();

        Assert.Equal(new[] { 5000, 5002, 5001d }, ticks.Select(t => t.Price));
        Assert.Equal(from.AddSeconds(40).Ticks + 1, ticks[2].TicksLeft);
        Assert.Equal(AggressorFlag.Sell, ticks[1].AggressorFlag);
    }

    [Fact]
    public void LoadsMinuteBarsFromTheIndicatorSeries_DatedAtTheirStart()
    {
        var from = BackEndFixture.HistoryStart;
        var bars = fixture.Vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = "CME:ESH7", Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last), FromTime = from, ToTime = from.AddMinutes(1)
        }).Cast<HistoryItemBar>().ToArray();

        Assert.Equal(2, bars.Length);
        Assert.Equal((from.Ticks, 5000d, 5002d, 5000d, 5001d, 6d, 3L), (bars[0].TicksLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume, bars[0].Ticks));
        Assert.Equal((from.AddMinutes(1).Ticks, 5001.5), (bars[1].TicksLeft, bars[1].Close));
    }
}
