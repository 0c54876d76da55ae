// Stands in for: the Intrinio data service (REST, JSON). A small server on 127.0.0.1 (free port) that holds
// securities, indices (stock-market, economic, SIC), forex currencies and pairs, daily prices, index values and realtime prices, and answers the GETs of the
// SDK stand-in (stubs/IntrinioSDK) from them: searches filter by the query, prices are cut to the asked dates and
// grouped into the asked frequency. Every request must carry a known api_key. What it does not hold answers 404; a page_size that is not a positive number answers 400.
using System.Collections.Concurrent;
using System.Globalization;
using ExchangeServers;
using Intrinio.SDK.Client;
using Intrinio.SDK.Model;
using Newtonsoft.Json;

namespace IntrinioServer;

public sealed class IntrinioTestServer : LocalServer
{
    private readonly ConcurrentDictionary<string, byte> apiKeys = new();
    private readonly ConcurrentDictionary<string, Security> securities = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, List<StockPriceSummary>> dailyPrices = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, RealtimeStockPrice> realtimePrices = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, IndexDetails> stockMarketIndices = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, List<HistoricalData>> indexValues = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, IndexDetails> economicIndices = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, IndexDetails> sicIndices = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, ForexCurrency> currencies = new(StringComparer.OrdinalIgnoreCase);
    private readonly ConcurrentDictionary<string, ForexPair> pairs = new(StringComparer.OrdinalIgnoreCase);

    /// <summary>The base path the SDK is pointed at (its Configuration reads it from INTRINIO_BASE_PATH).</summary>
    public string BasePath => HttpUrl;

    public void AddApiKey(string key) => apiKeys[key] = 0;
    public void RevokeApiKey(string key) => apiKeys.TryRemove(key, out _);
    public void AddSecurity(Security security) => securities[security.Id] = security;
    public void SetRealtimePrice(string securityId, RealtimeStockPrice price) => realtimePrices[securityId] = price;
    public void AddStockMarketIndex(IndexDetails index) => stockMarketIndices[index.Id] = index;
    public void AddEconomicIndex(IndexDetails index) => economicIndices[index.Id] = index;
    public void AddSicIndex(IndexDetails index) => sicIndices[index.Id] = index;
    public void AddCurrency(ForexCurrency currency) => currencies[currency.Code] = currency;
    public void AddPair(ForexPair pair) => pairs[pair.Code] = pair;

    public void AddIndexValue(string indexId, HistoricalData value)
    {
        var list = indexValues.GetOrAdd(indexId, _ => new List<HistoricalData>());
        lock (list)
            list.Add(value);
    }

    public void AddDailyPrice(string securityId, StockPriceSummary price)
    {
        var list = dailyPrices.GetOrAdd(securityId, _ => new List<StockPriceSummary>());
        lock (list)
            list.Add(price);
    }

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        var query = request.QueryParameters;
        if (!query.TryGetValue("api_key", out var key) || !apiKeys.ContainsKey(key))
            return Error(401, "Unauthorized", "The API key is missing or not valid");

        var parts = request.Path.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
        int pageSize = query.TryGetValue("page_size", out var size) ? int.TryParse(size, out var n) && n > 0 ? n : 0 : int.MaxValue;
        if (pageSize == 0)
            return Error(400, "Bad Request", $"Page size {size} is not valid");
        string text = query.TryGetValue("query", out var q) ? q : string.Empty;

        switch (parts)
        {
            case ["securities", "search"]:
                return Ok(new ApiResponseSecuritiesSearch
                {
                    Securities = securities.Values.Where(s => Matches(text, s.Ticker, s.Name)).Take(pageSize)
                        .Select(s => new SecuritySummary { Id = s.Id, Ticker = s.Ticker, Name = s.Name, Code = s.Code }).ToList()
                });
            case ["securities", var id]:
                return FindSecurity(id) is { } security ? Ok(security) : NotFound($"No security {id}");
            case ["securities", var id, "prices", "realtime"]:
                return FindSecurity(id) is { } s1 && realtimePrices.TryGetValue(s1.Id, out var price) ? Ok(price) : NotFound($"No realtime price for {id}");
            case ["securities", var id, "prices"]:
                return FindSecurity(id) is { } s2 ? StockPrices(s2.Id, query, pageSize) : NotFound($"No security {id}");
            case ["indices", "stock_market", "search"]:
                return Ok(SearchIndices(stockMarketIndices, text, pageSize));
            case ["indices", "economic", "search"]:
                return Ok(SearchIndices(economicIndices, text, pageSize));
            case ["indices", "sic", "search"]:
                return Ok(SearchIndices(sicIndices, text, pageSize));
            case ["indices", "stock_market", var id]:
                return stockMarketIndices.TryGetValue(id, out var marketIndex) ? Ok(marketIndex) : NotFound($"No index {id}");
            case ["indices", "stock_market", var id, "historical_data", _]:
                return stockMarketIndices.ContainsKey(id) ? IndexValues(id, query, pageSize) : NotFound($"No index {id}");
            case ["indices", "economic", var id]:
                return economicIndices.TryGetValue(id, out var economicIndex) ? Ok(economicIndex) : NotFound($"No index {id}");
            case ["indices", "sic", var id]:
                return sicIndices.TryGetValue(id, out var sicIndex) ? Ok(sicIndex) : NotFound($"No index {id}");
            case ["forex", "currencies"]:
                return Ok(new ApiResponseForexCurrencies { Currencies = currencies.Values.OrderBy(c => c.Code).ToList() });
            case ["forex", "pairs"]:
                return Ok(new ApiResponseForexPairs { Pairs = pairs.Values.OrderBy(p => p.Code).ToList() });
            default:
                return NotFound($"The service holds nothing at {request.Path}");
        }
    }

    private Security FindSecurity(string identifier)
        => securities.TryGetValue(identifier, out var security)
            ? security
            : securities.Values.FirstOrDefault(s => string.Equals(s.Ticker, identifier, StringComparison.OrdinalIgnoreCase));

    /// <summary>Daily prices in [start_date, end_date], grouped into the frequency, newest first, at most page_size.</summary>
    private HttpResponseData StockPrices(string securityId, IReadOnlyDictionary<string, string> query, int pageSize)
    {
        DateTime? start = ParseDate(query, "start_date"), end = ParseDate(query, "end_date");
        string frequency = query.TryGetValue("frequency", out var f) ? f : "daily";

        Func<DateTime, DateTime> periodStart = frequency switch
        {
            "daily" => d => d.Date,
            "weekly" => d => d.Date.AddDays(-(((int)d.DayOfWeek + 6) % 7)),
            "monthly" => d => new DateTime(d.Year, d.Month, 1),
            "quarterly" => d => new DateTime(d.Year, (d.Month - 1) / 3 * 3 + 1, 1),
            "yearly" => d => new DateTime(d.Year, 1, 1),
            _ => null
        };
        if (periodStart == null)
            return Error(400, "Bad Request", $"Unknown frequency {frequency}");

        List<StockPriceSummary> days;
        var list = dailyPrices.GetOrAdd(securityId, _ => new List<StockPriceSummary>());
        lock (list)
            days = list.Where(p => p.Date.HasValue && (start == null || p.Date.Value.Date >= start) && (end == null || p.Date.Value.Date <= end))
                .OrderBy(p => p.Date).ToList();

        var grouped = days.GroupBy(p => periodStart(p.Date.Value)).Select(g => new StockPriceSummary
        {
            Date = DateTime.SpecifyKind(g.Key, DateTimeKind.Utc),
            Open = g.First().Open,
            High = g.Max(p => p.High),
            Low = g.Min(p => p.Low),
            Close = g.Last().Close,
            Volume = g.Sum(p => p.Volume ?? 0)
        });

        return Ok(new ApiResponseSecurityStockPrices { StockPrices = grouped.OrderByDescending(p => p.Date).Take(pageSize).ToList() });
    }

    /// <summary>Values of the index in [start_date, end_date], newest first, at most page_size.</summary>
    private HttpResponseData IndexValues(string indexId, IReadOnlyDictionary<string, string> query, int pageSize)
    {
        DateTime? start = ParseDate(query, "start_date"), end = ParseDate(query, "end_date");
        var list = indexValues.GetOrAdd(indexId, _ => new List<HistoricalData>());
        lock (list)
            return Ok(new ApiResponseIndexHistoricalData
            {
                HistoricalData = list.Where(v => v.Date.HasValue && (start == null || v.Date.Value.Date >= start) && (end == null || v.Date.Value.Date <= end))
                    .OrderByDescending(v => v.Date).Take(pageSize).ToList()
            });
    }

    private static ApiResponseIndicesSearch SearchIndices(ConcurrentDictionary<string, IndexDetails> indices, string text, int pageSize)
        => new()
        {
            Indices = indices.Values.Where(i => Matches(text, i.Symbol, i.Name)).Take(pageSize)
                .Select(i => new IndexSummary { Id = i.Id, Symbol = i.Symbol, Name = i.Name }).ToList()
        };

    private static bool Matches(string text, params string[] values)
        => string.IsNullOrEmpty(text) || values.Any(v => v != null && v.Contains(text, StringComparison.OrdinalIgnoreCase));

    private static DateTime? ParseDate(IReadOnlyDictionary<string, string> query, string name)
        => query.TryGetValue(name, out var text) && DateTime.TryParseExact(text, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out var date)
            ? date
            : null;

    private static HttpResponseData Ok(object body) => new(200, JsonConvert.SerializeObject(body, ApiClient.JsonSettings));

    private static HttpResponseData NotFound(string message) => Error(404, "Not Found", message);

    private static HttpResponseData Error(int status, string error, string message)
        => new(status, JsonConvert.SerializeObject(new { error, message }));
}
