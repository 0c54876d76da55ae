using System.Collections.Concurrent;
using TaiPanServer;
using TaiPanVendor;
using TPRAccess;
using TradingPlatform.BusinessLayer;
using Xunit;

namespace TaiPanVendor.Tests;

/// <summary>One replacement RTD server with two exchanges, a stock, an index and a bond.</summary>
public sealed class RtdServerFixture : IDisposable
{
    public const string Password = "rtd-secret";
    public const int Sap = 1001, Dax = 1002, Bond = 1003;

    public RtdServer Server { get; } = RtdServer.Start(Password);

    public RtdServerFixture()
    {
        Server.UserInfo.Username = "rtd-user";
        Server.UserInfo.EMail = "user@example.org";
        Server.UserInfo.Exchanges[1] = new TPRCatalogItem { Id = 1, Name = "XETRA" };
        Server.UserInfo.Exchanges[2] = new TPRCatalogItem { Id = 2, Name = "FRA" };
        var now = RtdServer.ToServerTime(DateTime.UtcNow);
        Server.AddSymbol(new TPRSymbol
        {
            SymbolNo = Sap, SymbolString = "SAP.ETR", Name = "SAP SE", Exchange = 1, SecurityType = (int)TaiPanSymbolType.Stocks, Currency = "EUR",
            ISIN = "DE0007164600", LastTrade = new TPRQuoteTick { Quote = 120.5, Volume = 10, Time = now },
            LastBid = new TPRQuoteTick { Quote = 120.4, Volume = 100, Time = now }, LastAsk = new TPRQuoteTick { Quote = 120.6, Volume = 80, Time = now },
            PrevClose = 119
        });
        Server.AddSymbol(new TPRSymbol { SymbolNo = Dax, SymbolString = "DAX.ETR", Name = "DAX Index", Exchange = 1, SecurityType = (int)TaiPanSymbolType.Indices, Currency = "PKT" });
        Server.AddSymbol(new TPRSymbol { SymbolNo = Bond, SymbolString = "BUND.FRA", Name = "Bund 2034", Exchange = 2, SecurityType = (int)TaiPanSymbolType.Bonds, Currency = "EUR" });
    }

    public void Dispose() => Server.Dispose();
}

public class TaiPanVendorTests : IClassFixture<RtdServerFixture>
{
    private static readonly TimeSpan Wait = TimeSpan.FromSeconds(60);
    private readonly RtdServerFixture fixture;

    public TaiPanVendorTests(RtdServerFixture fixture)
    {
        this.fixture = fixture;
    }

    /// <summary>The core loads the part, lists its connection, and a connection is made from it with settings for the server.</summary>
    private Connection CreateConnection(string password)
    {
        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == TaiPanExtensions.VendorName);
        var connection = Core.Instance.Connections.CreateConnection(info, null);
        connection.Settings.GetItemByPath(TaiPanExtensions.TaiPanClientConnectionGroupName, TaiPanExtensions.TaiPanClientHost).Value = fixture.Server.Address;
        connection.Settings.GetItemByPath(TaiPanExtensions.TaiPanClientConnectionGroupName, TaiPanExtensions.TaiPanClientPassword).Value = new PasswordHolder(password);
        connection.Settings.GetItemByPath(TaiPanExtensions.TaiPanOptions, TaiPanExtensions.TaiPanNonFixedList).Value = true;
        return connection;
    }

    [Fact]
    public void ConnectsAndDisconnects_AndAWrongPasswordIsRefusedWithTheServerMessage()
    {
        var refused = CreateConnection("wrong");
        var refusal = refused.Connect();
        Assert.False(refusal.Success);
        Assert.Equal("Login refused: the password is not valid", refusal.Message);

        var connection = CreateConnection(RtdServerFixture.Password);
        Assert.True(connection.Connect().Success);
        Assert.Equal("rtd-user", Assert.Single(connection.BusinessObjects.Accounts).Id);
        connection.Disconnect();
        Assert.Equal(ConnectionState.Disconnected, connection.State);
    }

    [Fact]
    public void ListsIndicesAndStocks_AndLooksUpOtherSymbolsOnAnExchange()
    {
        var connection = CreateConnection(RtdServerFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            Assert.Equal(new[] { "1001", "1002" }, connection.BusinessObjects.Symbols.Select(s => s.Id).OrderBy(i => i));

            var found = connection.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "BUND", ExchangeIds = new List<string> { "2" }, SymbolTypes = new List<SymbolType>() });
            Assert.Equal("BUND.FRA", Assert.Single(found).Name);

            var looked = connection.GetSymbol(new GetSymbolRequestParameters { SymbolId = "1003" });
            Assert.Equal((SymbolType.Bonds, "Bund 2034"), (looked.SymbolType, looked.Description));
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void SubscribedSymbolGetsQuotesAndTrades()
    {
        var connection = CreateConnection(RtdServerFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol(RtdServerFixture.Sap.ToString());
            var quotes = new BlockingCollection<Quote>();
            var lasts = new BlockingCollection<Last>();
            QuoteHandler onQuote = (s, q) => quotes.Add(q);
            LastHandler onLast = (s, l) => lasts.Add(l);
            symbol.NewQuote += onQuote;
            symbol.NewLast += onLast;
            Assert.True(fixture.Server.WaitSubscribed(RtdServerFixture.Sap, Wait));

            // the snapshot of the subscription
            Assert.True(quotes.TryTake(out var snapshot, Wait));
            Assert.Equal((120.4, 120.6), (snapshot.Bid, snapshot.Ask));

            var time = DateTime.UtcNow;
            fixture.Server.Publish(RtdServerFixture.Sap, TPRQuoteTypes.TPRQuote_Bid, 120.45, 300, time);
            fixture.Server.Publish(RtdServerFixture.Sap, TPRQuoteTypes.TPRQuote_Trade, 120.55, 40, time);

            var quote = Next(quotes, q => q.Bid != snapshot.Bid);
            Assert.Equal((120.45, 300d, 120.6), (quote.Bid, quote.BidSize, quote.Ask));
            var last = Next(lasts, l => l.Time >= time.AddMilliseconds(-1)); // not the subscription's snapshot of the last trade
            Assert.Equal((120.55, 40d, AggressorFlag.Buy), (last.Price, last.Size, last.AggressorFlag));
            Assert.Equal(time.Ticks / TimeSpan.TicksPerMillisecond, last.Time.Ticks / TimeSpan.TicksPerMillisecond);

            symbol.NewQuote -= onQuote;
            symbol.NewLast -= onLast;
        }
        finally
        {
            connection.Disconnect();
        }
    }

    [Fact]
    public void SubscribedSymbolsDayBar_ChangePercentIsOfThePreviousClose()
    {
        var connection = CreateConnection(RtdServerFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            var symbol = connection.BusinessObjects.GetSymbol(RtdServerFixture.Sap.ToString());
            var dayBars = new BlockingCollection<DayBar>();
            DayBarHandler onDayBar = (s, d) => dayBars.Add(d);
            symbol.NewDayBar += onDayBar;
            var dayBar = Next(dayBars, d => !double.IsNaN(d.ChangePercentage));
            symbol.NewDayBar -= onDayBar;

            // the previous close is 119
            Assert.Equal(dayBar.Change * 100 / 119, dayBar.ChangePercentage, 9);
        }
        finally
        {
            connection.Disconnect();
        }
    }

    private static T Next<T>(BlockingCollection<T> items, Func<T, bool> match)
    {
        while (items.TryTake(out var item, Wait))
        {
            if (match(item))
                return item;
        }
        throw new TimeoutException("Nothing came");
    }

    [Fact]
    public void LoadsMinuteBarsOfAPeriod()
    {
        var start = DateTime.UtcNow.Date.AddDays(-2).AddHours(9);
        fixture.Server.Publish(RtdServerFixture.Dax, TPRQuoteTypes.TPRQuote_Trade, 18000, 5, start.AddSeconds(10));
        fixture.Server.Publish(RtdServerFixture.Dax, TPRQuoteTypes.TPRQuote_Trade, 18010, 3, start.AddSeconds(40));
        fixture.Server.Publish(RtdServerFixture.Dax, TPRQuoteTypes.TPRQuote_Trade, 17990, 2, start.AddSeconds(50));
        fixture.Server.Publish(RtdServerFixture.Dax, TPRQuoteTypes.TPRQuote_Trade, 18020, 4, start.AddMinutes(2).AddSeconds(5));
        fixture.Server.Publish(RtdServerFixture.Dax, TPRQuoteTypes.TPRQuote_Trade, 18100, 1, start.AddHours(2)); // outside the period

        var connection = CreateConnection(RtdServerFixture.Password);
        Assert.True(connection.Connect().Success);
        try
        {
            var history = connection.BusinessObjects.GetSymbol(RtdServerFixture.Dax.ToString()).GetHistory(new HistoryRequestParameters
            {
                Aggregation = new HistoryAggregationTime(Period.MIN1),
                FromTime = start,
                ToTime = start.AddHours(1)
            });

            var bars = history.Cast<HistoryItemBar>().ToList();
            Assert.Equal(2, bars.Count);
            Assert.Equal((start.Ticks, 18000d, 18010d, 17990d, 17990d, 10d), (bars[0].TicksLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
            Assert.Equal((start.AddMinutes(2).Ticks, 18020d), (bars[1].TicksLeft, bars[1].Close));
        }
        finally
        {
            connection.Disconnect();
        }
    }
}
