using Intrinio.SDK.Model;
using TradingPlatform.BusinessLayer;

namespace IntrinioVendor.Tests;

[Collection(IntrinioCollection.Name)]
public sealed class IntrinioVendorTests
{
    private readonly IntrinioFixture fixture;

    public IntrinioVendorTests(IntrinioFixture fixture)
    {
        this.fixture = fixture;
    }

    [Fact]
    public void ConnectsAndDisconnects_EmptyTokenRefused_WrongTokenRefusedByService()
    {
        var connection = IntrinioFixture.CreateConnection(IntrinioFixture.Token);
        Assert.True(connection.Connect().Success);
        Assert.Equal(ConnectionState.Connected, connection.State);
        connection.Disconnect();
        Assert.Equal(ConnectionState.Disconnected, connection.State);

        var empty = IntrinioFixture.CreateConnection(string.Empty);
        var refused = empty.Connect();
        Assert.False(refused.Success);
        Assert.Equal("Token must not be empty!", refused.Message);

        // The vendor takes any other token; the service refuses its requests, and a history request brings the
        // service's error to the user as a refused deal ticket.
        const string revoked = "revoked-token";
        fixture.Server.AddApiKey(revoked);
        var wrong = IntrinioFixture.CreateConnection(revoked);
        Assert.True(wrong.Connect().Success);
        var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "sec_AAA" }, wrong.Id);
        fixture.Server.RevokeApiKey(revoked);

        var tickets = new List<string>();
        void OnLog(ApplicationLoggerEvent e)
        {
            if (e.Event?.StartsWith("Refuse") == true)
                lock (tickets)
                    tickets.Add(e.Event);
        }
        Core.Instance.Loggers.NewLog += OnLog;
        try
        {
            Assert.Empty(LoadDaily(symbol, DateTime.UtcNow.AddDays(-5), DateTime.UtcNow));
            Assert.True(SpinWait.SpinUntil(() => { lock (tickets) return tickets.Count > 0; }, 60000));
            Assert.Equal("Refuse: Unauthorized", tickets[0]);
        }
        finally
        {
            Core.Instance.Loggers.NewLog -= OnLog;
            wrong.Disconnect();
        }
    }

    [Fact]
    public void ListsForexSymbols_SearchesAndLooksUpSecurities()
    {
        var pair = fixture.Connection.BusinessObjects.GetSymbol("EURUSD");
        Assert.Equal(SymbolType.Forex, pair.SymbolType);
        Assert.Equal("Euro vs US Dollar", pair.Description);

        var found = Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters { ConnectionId = fixture.Connection.Id, FilterName = "alpha" });
        Assert.Equal(new[] { "AAA", "$ALP" }, found.Select(s => s.Name).OrderBy(n => n != "AAA").ToArray());

        var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "sec_AAA" }, fixture.Connection.Id);
        Assert.Equal("AAA", symbol.Name);
        Assert.Equal("Alpha Apparel Inc", symbol.Description);
        Assert.Equal(SymbolType.Equities, symbol.SymbolType);
        Assert.Equal(100, symbol.LotSize);
        Assert.Same(symbol, fixture.Connection.BusinessObjects.GetSymbol("sec_AAA"));
        Assert.Null(Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "sec_NONE" }, fixture.Connection.Id));
    }

    [Fact]
    public async Task SubscribedSymbolReceivesQuotes()
    {
        fixture.Server.SetRealtimePrice("sec_BBB", new RealtimeStockPrice
        {
            UpdatedOn = new DateTime(2024, 3, 1, 15, 0, 0, DateTimeKind.Utc), LastPrice = 41.5m, BidPrice = 41.4m, BidSize = 300,
            AskPrice = 41.6m, AskSize = 200, OpenPrice = 40m, HighPrice = 42m, LowPrice = 39.5m, ExchangeVolume = 125000
        });
        var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "sec_BBB" }, fixture.Connection.Id);

        var received = new TaskCompletionSource<DayBar>(TaskCreationOptions.RunContinuationsAsynchronously);
        DayBarHandler handler = (_, dayBar) => received.TrySetResult(dayBar);
        symbol.NewDayBar += handler;
        try
        {
            var dayBar = await received.Task.WaitAsync(TimeSpan.FromSeconds(60));
            Assert.Equal(41.5, dayBar.Last);
            Assert.Equal(41.4, symbol.Bid);
            Assert.Equal(41.6, symbol.Ask);
            Assert.Equal(125000, symbol.Volume);
        }
        finally
        {
            symbol.NewDayBar -= handler;
        }
    }

    [Fact]
    public void LoadsDailyBarsOfAPeriod()
    {
        var start = new DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc);
        for (int day = 0; day < 20; day++)
            fixture.Server.AddDailyPrice("sec_AAA", new StockPriceSummary
            {
                Date = start.AddDays(day), Open = 100 + day, High = 102 + day, Low = 99 + day, Close = 101 + day, Volume = 1000 * (day + 1)
            });
        var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "sec_AAA" }, fixture.Connection.Id);

        var bars = LoadDaily(symbol, start.AddDays(5), start.AddDays(10).AddTicks(-1));

        Assert.Equal(new[] { 6, 7, 8, 9, 10 }, bars.Select(b => b.TimeLeft.Day).ToArray());
        Assert.Equal(new[] { 106.0, 107, 108, 109, 110 }, bars.Select(b => b.Close).ToArray());
        Assert.Equal(6000, bars[0].Volume);
    }

    [Fact]
    public void LoadsIndexTicksOfSeveralDays()
    {
        var start = new DateTime(2024, 2, 1, 0, 0, 0, DateTimeKind.Utc);
        for (int day = 0; day < 5; day++)
            fixture.Server.AddIndexValue("idx_ALP", new Intrinio.SDK.Model.HistoricalData { Date = start.AddDays(day), Value = 500 + day });
        Core.Instance.SearchSymbols(new SearchSymbolsRequestParameters { ConnectionId = fixture.Connection.Id, FilterName = "alpha" });
        var symbol = Core.Instance.GetSymbol(new GetSymbolRequestParameters { SymbolId = "idx_ALP" }, fixture.Connection.Id);

        var ticks = symbol.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTick(HistoryType.Last),
            FromTime = start,
            ToTime = start.AddDays(4)
        }).Cast<HistoryItemLast>().ToList();

        Assert.Equal(new[] { 500.0, 501, 502, 503, 504 }, ticks.Select(t => t.Price).OrderBy(p => p).ToArray());
    }

    private static List<HistoryItemBar> LoadDaily(Symbol symbol, DateTime from, DateTime to)
        => symbol.GetHistory(new HistoryRequestParameters
        {
            Aggregation = new HistoryAggregationTime(Period.DAY1, HistoryType.Last),
            FromTime = from,
            ToTime = to
        }).Cast<HistoryItemBar>().ToList();
}
