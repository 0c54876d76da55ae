using System.Reflection;
using QuandlServer;
using QuandlVendor;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using static QuandlServer.QuandlTestServer;

namespace WeltenoVendors.Tests;

/// <summary>
/// 035's Quandl vendor against the replacement service. Its Connect begins with the multi-asset licence check (refused
/// here), so the job tests begin behind it: the vendor object with the key Connect would keep.
/// </summary>
[Collection("Quandl")]
public sealed class QuandlVendorTests : IDisposable
{
    private const string Key = "q-key";
    private readonly QuandlTestServer server = new(Key);
    private readonly global::QuandlVendor.QuandlVendor vendor = new();
    private readonly List<Message> pushed = new();

    public QuandlVendorTests()
    {
        QuandlAPIClient.API_DATABASES_ADDRESS = server.DatabasesUrl;
        QuandlAPIClient.API_DATASETS_ADDRESS = server.DatasetsUrl;
        QuandlAPIClient.API_HISTORY_ADRESS = server.HistoryUrl;
        typeof(global::QuandlVendor.QuandlVendor).GetField("apiKey", BindingFlags.NonPublic | BindingFlags.Instance)!.SetValue(vendor, Key);
        vendor.NewMessage += (_, e) => pushed.Add(e.Message);
    }

    public void Dispose() => server.Dispose();

    [Fact]
    public void ConnectIsRefusedByTheMultiAssetLicence()
    {
        Core.Instance.Initialize();
        var info = Core.Instance.Connections.ConnectionsInfo.Single(i => i.VendorName == "Quandl");
        var connection = Core.Instance.Connections.CreateConnection(info, null);

        var result = connection.Connect();

        Assert.False(result.Success);
        Assert.Contains("multi-asset package", result.Message);
        Assert.Equal(0, server.Requests);
    }

    [Fact]
    public void ExchangesAreReadPageByPage_AndSearchFindsDatasetsAsSymbols()
    {
        for (var i = 0; i < 130; i++)
            server.AddDatabase("DB" + i);
        server.AddDataset("CHRIS", "CME_CL1", "Crude Oil Futures, Continuous Contract #1");
        server.AddDataset("WIKI", "AAPL", "Apple Inc. prices");

        var exchanges = vendor.GetExchanges(CancellationToken.None);
        Assert.Equal(130, exchanges.Count);
        Assert.Equal("DB129", exchanges[^1].Id);

        var found = vendor.SearchSymbols(new SearchSymbolsRequestParameters { FilterName = "crude" });
        var symbol = (MessageSymbol)Assert.Single(found);
        Assert.Equal(("CME_CL1@CHRIS", "CHRIS", "Crude Oil Futures, Continuous Contract #1"), (symbol.Id, symbol.ExchangeId, symbol.Description));

        Assert.Equal("AAPL@WIKI", vendor.GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = "AAPL@WIKI" }).Id);
    }

    [Fact]
    public void DailyBarsLoadOldestFirst()
    {
        server.AddDataset("WIKI", "AAPL", "Apple", new Row(new DateTime(2024, 1, 3), 185.5, 186, 183, 184.25, 58_000), new Row(new DateTime(2024, 1, 2), 187, 188.5, 183.9, 185.6, 82_000));

        var bars = Load("AAPL@WIKI", Period.DAY1, new DateTime(2024, 1, 1), new DateTime(2024, 1, 31));

        Assert.Equal(2, bars.Count);
        Assert.Equal((new DateTime(2024, 1, 2), 187d, 188.5, 183.9, 185.6, 82_000d), (bars[0].TimeLeft, bars[0].Open, bars[0].High, bars[0].Low, bars[0].Close, bars[0].Volume));
        Assert.Equal(184.25, bars[1].Close);
    }

    [Fact]
    public void MonthlyBarsStampedAtMonthEndMoveToTheFirstOfTheMonth()
    {
        server.AddDataset("WIKI", "AAPL", "Apple", new Row(new DateTime(2024, 2, 5), 1, 2, 0.5, 1.5, 10), new Row(new DateTime(2024, 3, 28), 2, 3, 1.5, 2.5, 20));

        var bars = Load("AAPL@WIKI", new Period(BasePeriod.Month, 1), new DateTime(2024, 1, 1), new DateTime(2024, 3, 31));

        Assert.Equal(new[] { new DateTime(2024, 2, 1), new DateTime(2024, 3, 1) }, bars.Select(b => b.TimeLeft.Date));
    }

    [Fact]
    public void SettleColumnStandsForAMissingClose()
    {
        server.AddDataset("CHRIS", "CME_CL1", "Crude", new[] { "Date", "Open", "High", "Low", "Settle", "Volume" }, new Row(new DateTime(2024, 1, 2), 71, 72.5, 70.1, 72.2, 300));

        Assert.Equal(72.2, Load("CME_CL1@CHRIS", Period.DAY1, new DateTime(2024, 1, 1), new DateTime(2024, 1, 5)).Single().Close);
    }

    [Fact]
    public void RefusedHistoryRequestIsPushedAsRefusedTicketWithTheServicesMessage()
    {
        var bars = Load("NOPE@WIKI", Period.DAY1, new DateTime(2024, 1, 1), new DateTime(2024, 1, 5));

        Assert.Empty(bars);
        var ticket = Assert.IsType<MessageDealTicket>(Assert.Single(pushed));
        Assert.Contains("incorrect Quandl code", ticket.Text);
    }

    private List<HistoryItemBar> Load(string symbolId, Period period, DateTime from, DateTime to)
        => vendor.LoadHistory(new HistoryRequestParameters
        {
            SymbolId = symbolId,
            Aggregation = new HistoryAggregationTime(period),
            FromTime = from,
            ToTime = to,
            CancellationToken = CancellationToken.None
        }).Cast<HistoryItemBar>().ToList();
}
