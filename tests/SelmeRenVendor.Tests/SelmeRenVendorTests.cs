using System.Collections.Concurrent;
using SelmeRen.API;
using SelmeRenServer;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Xunit;

namespace SelmeRenVendor.Tests;

/// <summary>One replacement SelmeRen service for the tests; the client is pointed at it.</summary>
public sealed class SelmeRenServiceFixture : IAsyncLifetime
{
    public const string Wmid = "7001";
    public const string User = "trader";
    public const string Password = "s3cret";

    public SelmeRenService Server { get; private set; }

    public async Task InitializeAsync()
    {
        Server = await SelmeRenService.StartAsync();
        Server.AddAccount(Wmid, User, Password);
        Server.AddInstrument("IBM", "NYE", "International Business Machines", "EQUITY");
        Server.AddInstrument("SPY", "ARCA", "SPDR S&P 500 ETF Trust", "ETF");
        Server.AddInstrument("MSFT", "NSD", "Microsoft Corp", "EQUITY");
        Server.AddInstrument("MSTR", "NSD", "MicroStrategy Inc", "EQUITY");
        SelmeRenClient.BaseUri = Server.BaseUri;
    }

    public async Task DisposeAsync() => await Server.DisposeAsync();
}

public class SelmeRenVendorTests : IClassFixture<SelmeRenServiceFixture>
{
    private static readonly TimeSpan Wait = TimeSpan.FromSeconds(60);
    private readonly SelmeRenServiceFixture fixture;

    public SelmeRenVendorTests(SelmeRenServiceFixture fixture)
    {
        this.fixture = fixture;
    }

    /// <summary>The core loads the part, lists its connection, and a connection is made from it with these credentials.</summary>
    private static Connection CreateConnection(string password)
    {
        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorAssembly == typeof(global::SelmeRenVendor.SelmeRenVendor).Assembly);
        var connection = Core.Instance.Connections.CreateConnection(info, null);
        var login = (IList<SettingItem>)connection.Settings.OfType<SettingItemGroup>().Single().Value;
        login.Single(s => s.Name == Vendor.LOGIN_PARAMETER_USER).Value = SelmeRenServiceFixture.User;
        login.Single(s => s.Name == Vendor.LOGIN_PARAMETER_PASSWORD).Value = new PasswordHolder(password);
        login.OfType<SettingItemPassword>().Single(s => s.Name != Vendor.LOGIN_PARAMETER_PASSWORD).Value = new PasswordHolder(SelmeRenServiceFixture.Wmid);
        return connection;
    }

    [Fact]
    public void ConnectsAndDisconnects_AndAWrongPasswordIsRefusedWithTheServiceMessage()
    {
        var refused = CreateConnection("wrong");
        var refusal = refused.Connect();
        Assert.False(refusal.Success);
        Assert.Equal("Invalid username or password", refusal.Message);
        Assert.False(refused.Connected);

        var connection = CreateConnection(SelmeRenServiceFixture.Password);
        Assert.True(connection.Connect().Success);
        Assert.Equal(ConnectionState.Connected, connection.State);

        connection.Disconnect();
        Assert.Equal(ConnectionState.Disconnected, connection.State);
    }

    [Fact]
    public void ListsDefaultSymbols_AndLooksUpSymbolsOfAnExchange()
    {
        var connection = CreateConnection(SelmeRenServiceFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            // of the vendor's default list, those the service knows
            Assert.Equal(new[] { "IBM", "SPY" }, connection.BusinessObjects.Symbols.Select(s => s.Id).OrderBy(i => i));

            var found = connection.SearchSymbols(new SearchSymbolsRequestParameters
            {
                FilterName = "MS",
                ExchangeIds = new List<string> { "NSD" },
                SymbolTypes = new List<SymbolType> { SymbolType.Indexes, SymbolType.Equities, SymbolType.ETF, SymbolType.Bonds, SymbolType.Forex, SymbolType.Futures, SymbolType.Options }
            });
            Assert.Equal(new[] { "MSFT", "MSTR" }, found.Select(s => s.Id).OrderBy(i => i));
            Assert.Contains(found, s => s.Description == "Microsoft Corp");

            var looked = connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = "MSFT" });
            Assert.Equal("Microsoft Corp", looked.Description);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void SubscribedSymbolGetsQuotesAndTrades()
    {
        var connection = CreateConnection(SelmeRenServiceFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol("IBM");
            var quotes = new BlockingCollection<Quote>();
            var lasts = new BlockingCollection<Last>();
            QuoteHandler onQuote = (s, q) => quotes.Add(q);
            LastHandler onLast = (s, l) => lasts.Add(l);
            symbol.NewQuote += onQuote;
            symbol.NewLast += onLast;

            Assert.True(fixture.Server.WaitSubscribed("IBM", "MSG_TYPE_QUOTE", Wait));
            Assert.True(fixture.Server.WaitSubscribed("IBM", "MSG_TYPE_TRADE", Wait));
            fixture.Server.PublishQuote("IBM", 180.10, 300, 180.20, 500, DateTime.UtcNow);
            fixture.Server.PublishTrade("IBM", 180.15, 200, DateTime.UtcNow.AddSeconds(1));

            Assert.True(quotes.TryTake(out var quote, Wait));
            Assert.Equal((180.10, 300d, 180.20, 500d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            Assert.True(lasts.TryTake(out var last, Wait));
            Assert.Equal((180.15, 200d), (last.Price, last.Size));
            Assert.Equal(180.15, symbol.Last);

            symbol.NewQuote -= onQuote;
            symbol.NewLast -= onLast;
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void NewQuoteSubscriberGetsTheCurrentQuote()
    {
        fixture.Server.PublishQuote("SPY", 501.10, 40, 501.20, 60, DateTime.UtcNow);
        var connection = CreateConnection(SelmeRenServiceFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol("SPY");
            var quotes = new BlockingCollection<Quote>();
            QuoteHandler onQuote = (s, q) => quotes.Add(q);
            symbol.NewQuote += onQuote;

            Assert.True(quotes.TryTake(out var quote, Wait));
            Assert.Equal((501.10, 40d, 501.20, 60d), (quote.Bid, quote.BidSize, quote.Ask, quote.AskSize));
            symbol.NewQuote -= onQuote;
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void LoadsDailyBarsOfAPeriod()
    {
        var today = DateTime.UtcNow.Date;
        fixture.Server.PublishTrade("SPY", 500, 10, today.AddDays(-3).AddHours(14));
        fixture.Server.PublishTrade("SPY", 504, 20, today.AddDays(-3).AddHours(15));
        fixture.Server.PublishTrade("SPY", 499, 5, today.AddDays(-3).AddHours(16));
        fixture.Server.PublishTrade("SPY", 502, 7, today.AddDays(-2).AddHours(14));
        fixture.Server.PublishTrade("SPY", 510, 1, today.AddMinutes(1)); // outside the period

        var connection = CreateConnection(SelmeRenServiceFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            var history = connection.BusinessObjects.GetSymbol("SPY").GetHistory(new HistoryRequestParameters
            {
                Aggregation = new HistoryAggregationTime(Period.DAY1),
                FromTime = today.AddDays(-5),
                ToTime = today
            });

            var bars = history.Cast<HistoryItemBar>().ToList();
            Assert.Equal(2, bars.Count);
            Assert.Equal((today.AddDays(-3).Ticks, 500d, 504d, 499d, 499d, 35d, 3L), (bars[0].TicksLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume, bars[0].Ticks));
            Assert.Equal((today.AddDays(-2).Ticks, 502d, 7d), (bars[1].TicksLeft, bars[1].Close, bars[1].Volume));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
