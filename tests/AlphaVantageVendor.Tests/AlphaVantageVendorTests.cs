using AlphaVantage.Net;
using AlphaVantageServer;
using static AlphaVantageServer.AlphaVantageTestServer;

namespace AlphaVantageVendor.Tests;

/// <summary>
/// The vendor's jobs behind its guard: each test makes the calls AlphaVantageVendor makes (GetAssets, SearchSymbols,
/// the polling loop, LoadHistory) through the part's request classes and client, against the replacement service.
/// </summary>
public sealed class AlphaVantageVendorTests : IDisposable
{
    private const string Key = "av-key";
    private static readonly DateTime Day = new(2024, 3, 4, 15, 0, 0, DateTimeKind.Utc);
    private readonly AlphaVantageTestServer server = new(Key);

    public AlphaVantageVendorTests()
    {
        APIClient.BaseUrl = server.QueryUrl;
        server.AddStock(new Stock("IBM", "International Business Machines", "USD", 190.5, 188, 191, 187.5, 189, 3_500_000));
        server.AddStock(new Stock("IBMN", "iShares Municipal Bond", "USD", 25.1, 25, 25.2, 24.9, 25.05, 80_000));
    }

    public void Dispose() => server.Dispose();

    [Fact]
    public void AccessTokenIsSentWithEachRequest_AnotherTokenFindsNothing()
    {
        var found = SearchSymbol.Load("ibm", Key, CancellationToken.None);
        Assert.Equal(new[] { "IBM", "IBMN" }, found.BestMatches.Select(m => m.Symbol).OrderBy(s => s));
        Assert.Equal("USD", found.BestMatches[0].Currency);

        var refused = SearchSymbol.Load("ibm", "other-key", CancellationToken.None);
        Assert.Null(refused.BestMatches);
    }

    [Fact]
    public void AssetListsLoadCodesAndNames()
    {
        server.AddCurrency("USD", "United States Dollar");
        server.AddCurrency("EUR", "Euro");
        server.AddCoin("BTC", "Bitcoin");

        var currencies = Commodities.Load(server.CurrencyListUrl).ReceivedAssets.ToArray();
        Assert.Equal(new[] { ("USD", "United States Dollar"), ("EUR", "Euro") }, currencies.Select(a => (a.Id, a.Name)));
        Assert.Equal("BTC", Commodities.Load(server.CoinListUrl).ReceivedAssets.Single().Id);
    }

    [Fact]
    public void PolledQuotesCarryRateAndStockPrices()
    {
        server.SetRate("EUR", "USD", 1.0841, 1.0843);

        var rate = ExchangeRate.Load(Key, new ForexPair { FromCurrency = "EUR", ToCurrency = "USD" }, CancellationToken.None).ExchangeRate;
        Assert.Equal((1.0841, 1.0843), (rate.BidPrice, rate.AskPrice));

        var quote = StockQoute.Load(Key, "IBM", CancellationToken.None).Quote;
        Assert.Equal((190.5, 188d, 191d, 187.5, 189d, 3_500_000d), (quote.Price, quote.Open, quote.High, quote.Low, quote.PreviousClose, quote.Volume));
    }

    [Fact]
    public void HistoryBarsComeAsCsvRowsOfTheAskedInterval()
    {
        server.AddBars(StockTimeSeries.IntraInterface, "IBM", StockTimeSeries.Mins5,
            new Bar(Day, 188, 189, 187, 188.5, 1000), new Bar(Day.AddMinutes(5), 188.5, 190, 188, 189.5, 1500));
        server.AddBars(StockTimeSeries.IntraInterface, "IBM", StockTimeSeries.Mins15, new Bar(Day, 1, 1, 1, 1, 1));

        var rows = new List<string>();
        StockTimeSeries.Load(Key, StockTimeSeries.IntraInterface, "IBM", StockTimeSeries.Mins5, rows.Add, CancellationToken.None);
        Assert.Equal(new[] { "2024-03-04 15:05:00,188.5,190,188,189.5,1500", "2024-03-04 15:00:00,188,189,187,188.5,1000" }, rows);
    }

    [Fact]
    public void RefusedHistoryRequestThrowsTheServicesErrorMessage()
    {
        // A JSON body on a CSV request is the service's refusal: the vendor's LoadHistory logs it and pushes its message
        // as a refused ticket (the message's key "Error Message" was not bound before).
        var e = Assert.ThrowsAny<Exception>(() => HistoricalForexData.Load(Key, HistoricalForexData.DailyInterface, new ForexPair { FromCurrency = "EUR", ToCurrency = "JPY" }, _ => { }, CancellationToken.None));
        Assert.Equal("Invalid API call.", e.Message);
    }
}
