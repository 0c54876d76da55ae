// Stands in for: the REST clients of the broker's C# SDK (Alpaca.Markets) that 039_AlpacaVendor calls (trading,
// stock data, crypto data, options data). Each call is one HTTP request with the key headers to the environment's
// address; JSON answers become the model types, and an error answer throws RestClientErrorException.
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;

namespace Alpaca.Markets;

public interface IAlpacaTradingClient : IDisposable
{
    Task<IReadOnlyList<IAsset>> ListAssetsAsync(AssetsRequest request, CancellationToken cancellationToken = default);
    Task<IAccount> GetAccountAsync(CancellationToken cancellationToken = default);
    Task<IClock> GetClockAsync(CancellationToken cancellationToken = default);
    Task<IReadOnlyList<IOrder>> ListOrdersAsync(ListOrdersRequest request, CancellationToken cancellationToken = default);
    Task<IOrder> PostOrderAsync(NewOrderRequest request, CancellationToken cancellationToken = default);
    Task<bool> CancelOrderAsync(Guid orderId, CancellationToken cancellationToken = default);
    Task<IReadOnlyList<IPosition>> ListPositionsAsync(CancellationToken cancellationToken = default);
    Task<IPosition> GetPositionAsync(string symbol, CancellationToken cancellationToken = default);
    Task<IOrder> DeletePositionAsync(DeletePositionRequest request, CancellationToken cancellationToken = default);
    Task<IPage<IOptionContract>> ListOptionContractsAsync(OptionContractsRequest request, CancellationToken cancellationToken = default);
    Task<IReadOnlyList<IAccountActivity>> ListAccountActivitiesAsync(AccountActivitiesRequest request, CancellationToken cancellationToken = default);
}

public interface IAlpacaDataClient : IDisposable
{
    Task<IQuote> GetLatestQuoteAsync(LatestMarketDataRequest request, CancellationToken cancellationToken = default);
    Task<ITrade> GetLatestTradeAsync(LatestMarketDataRequest request, CancellationToken cancellationToken = default);
    Task<IMultiPage<ITrade>> GetHistoricalTradesAsync(HistoricalTradesRequest request, CancellationToken cancellationToken = default);
    Task<IMultiPage<IBar>> GetHistoricalBarsAsync(HistoricalBarsRequest request, CancellationToken cancellationToken = default);
}

public interface IAlpacaCryptoDataClient : IDisposable
{
    Task<IReadOnlyDictionary<string, IQuote>> ListLatestQuotesAsync(LatestDataListRequest request, CancellationToken cancellationToken = default);
    Task<IReadOnlyDictionary<string, ITrade>> ListLatestTradesAsync(LatestDataListRequest request, CancellationToken cancellationToken = default);
    Task<IReadOnlyDictionary<string, IOrderBook>> ListLatestOrderBooksAsync(LatestOrderBooksRequest request, CancellationToken cancellationToken = default);
    Task<IMultiPage<ITrade>> GetHistoricalTradesAsync(HistoricalCryptoTradesRequest request, CancellationToken cancellationToken = default);
    Task<IMultiPage<IBar>> GetHistoricalBarsAsync(HistoricalCryptoBarsRequest request, CancellationToken cancellationToken = default);
}

public interface IAlpacaOptionsDataClient : IDisposable
{
}

internal abstract class RestClient : IDisposable
{
    private readonly HttpClient http;

    protected RestClient(Uri baseAddress, SecurityKey key)
    {
        http = new HttpClient { BaseAddress = baseAddress };
        foreach (var header in key.Headers)
            http.DefaultRequestHeaders.Add(header.Key, header.Value);
    }

    protected async Task<string> SendAsync(HttpMethod method, string route, string body, CancellationToken cancellationToken)
    {
        using var request = new HttpRequestMessage(method, route);
        if (body != null)
            request.Content = new StringContent(body, Encoding.UTF8, new MediaTypeHeaderValue("application/json"));
        using var response = await http.SendAsync(request, cancellationToken).ConfigureAwait(false);
        var text = await response.Content.ReadAsStringAsync(cancellationToken).ConfigureAwait(false);
        if (!response.IsSuccessStatusCode)
            throw new RestClientErrorException((int)response.StatusCode, ErrorMessage(text) ?? response.ReasonPhrase);
        return text;
    }

    protected async Task<T> GetAsync<T>(string route, CancellationToken cancellationToken)
        => Json.Read<T>(await SendAsync(HttpMethod.Get, route, null, cancellationToken).ConfigureAwait(false));

    protected async Task<JsonElement> GetElementAsync(string route, CancellationToken cancellationToken)
        => JsonDocument.Parse(await SendAsync(HttpMethod.Get, route, null, cancellationToken).ConfigureAwait(false)).RootElement;

    /// <summary>A map of symbol to item(s) under one property; each item takes its symbol from its key.</summary>
    protected static Dictionary<string, TValue> BySymbol<TValue>(JsonElement root, string property, Func<string, JsonElement, TValue> read)
    {
        var result = new Dictionary<string, TValue>();
        if (root.TryGetProperty(property, out var map) && map.ValueKind == JsonValueKind.Object)
            foreach (var item in map.EnumerateObject())
                result[item.Name] = read(item.Name, item.Value);
        return result;
    }

    protected static T WithSymbol<T>(string symbol, JsonElement element) where T : class
    {
        var item = Json.Read<T>(element);
        typeof(T).GetProperty("Symbol")!.SetValue(item, symbol);
        return item;
    }

    protected static IMultiPage<T> MultiPage<T, TJson>(JsonElement root, string property) where TJson : class, T
        => new MultiPage<T>
        {
            Items = BySymbol<IReadOnlyList<T>>(root, property, (symbol, list) => list.ValueKind == JsonValueKind.Array
                ? list.EnumerateArray().Select(e => (T)WithSymbol<TJson>(symbol, e)).ToList()
                : new List<T>()),
            NextPageToken = root.TryGetProperty("next_page_token", out var token) && token.ValueKind == JsonValueKind.String ? token.GetString() : null
        };

    private static string ErrorMessage(string text)
    {
        try
        {
            using var document = JsonDocument.Parse(text);
            return document.RootElement.TryGetProperty("message", out var message) ? message.GetString() : null;
        }
        catch (JsonException)
        {
            return string.IsNullOrWhiteSpace(text) ? null : text;
        }
    }

    public void Dispose() => http.Dispose();
}

internal sealed class AlpacaTradingClient(Uri baseAddress, SecurityKey key) : RestClient(baseAddress, key), IAlpacaTradingClient
{
    public async Task<IReadOnlyList<IAsset>> ListAssetsAsync(AssetsRequest request, CancellationToken cancellationToken = default)
        => await GetAsync<List<JsonAsset>>(request.Route, cancellationToken).ConfigureAwait(false);

    public async Task<IAccount> GetAccountAsync(CancellationToken cancellationToken = default)
        => await GetAsync<JsonAccount>("v2/account", cancellationToken).ConfigureAwait(false);

    public async Task<IClock> GetClockAsync(CancellationToken cancellationToken = default)
        => await GetAsync<JsonClock>("v2/clock", cancellationToken).ConfigureAwait(false);

    public async Task<IReadOnlyList<IOrder>> ListOrdersAsync(ListOrdersRequest request, CancellationToken cancellationToken = default)
        => await GetAsync<List<JsonOrder>>(request.Route, cancellationToken).ConfigureAwait(false);

    public async Task<IOrder> PostOrderAsync(NewOrderRequest request, CancellationToken cancellationToken = default)
        => Json.Read<JsonOrder>(await SendAsync(HttpMethod.Post, "v2/orders", request.Body(), cancellationToken).ConfigureAwait(false));

    public async Task<bool> CancelOrderAsync(Guid orderId, CancellationToken cancellationToken = default)
    {
        await SendAsync(HttpMethod.Delete, "v2/orders/" + orderId.ToString("D"), null, cancellationToken).ConfigureAwait(false);
        return true;
    }

    public async Task<IReadOnlyList<IPosition>> ListPositionsAsync(CancellationToken cancellationToken = default)
        => await GetAsync<List<JsonPosition>>("v2/positions", cancellationToken).ConfigureAwait(false);

    public async Task<IPosition> GetPositionAsync(string symbol, CancellationToken cancellationToken = default)
        => await GetAsync<JsonPosition>("v2/positions/" + Uri.EscapeDataString(symbol), cancellationToken).ConfigureAwait(false);

    public async Task<IOrder> DeletePositionAsync(DeletePositionRequest request, CancellationToken cancellationToken = default)
        => Json.Read<JsonOrder>(await SendAsync(HttpMethod.Delete, request.Route, null, cancellationToken).ConfigureAwait(false));

    public async Task<IPage<IOptionContract>> ListOptionContractsAsync(OptionContractsRequest request, CancellationToken cancellationToken = default)
    {
        var root = await GetElementAsync(request.Route, cancellationToken).ConfigureAwait(false);
        return new Page<IOptionContract>
        {
            Items = root.TryGetProperty("option_contracts", out var list) ? Json.Read<List<JsonOptionContract>>(list) : new List<JsonOptionContract>(),
            NextPageToken = root.TryGetProperty("next_page_token", out var token) && token.ValueKind == JsonValueKind.String ? token.GetString() : null
        };
    }

    public async Task<IReadOnlyList<IAccountActivity>> ListAccountActivitiesAsync(AccountActivitiesRequest request, CancellationToken cancellationToken = default)
        => await GetAsync<List<JsonAccountActivity>>(request.Route, cancellationToken).ConfigureAwait(false);
}

internal sealed class AlpacaDataClient(Uri baseAddress, SecurityKey key) : RestClient(baseAddress, key), IAlpacaDataClient
{
    public async Task<IQuote> GetLatestQuoteAsync(LatestMarketDataRequest request, CancellationToken cancellationToken = default)
    {
        var root = await GetElementAsync(request.Route("quotes"), cancellationToken).ConfigureAwait(false);
        return WithSymbol<JsonQuote>(root.GetProperty("symbol").GetString(), root.GetProperty("quote"));
    }

    public async Task<ITrade> GetLatestTradeAsync(LatestMarketDataRequest request, CancellationToken cancellationToken = default)
    {
        var root = await GetElementAsync(request.Route("trades"), cancellationToken).ConfigureAwait(false);
        return WithSymbol<JsonTrade>(root.GetProperty("symbol").GetString(), root.GetProperty("trade"));
    }

    public async Task<IMultiPage<ITrade>> GetHistoricalTradesAsync(HistoricalTradesRequest request, CancellationToken cancellationToken = default)
        => MultiPage<ITrade, JsonTrade>(await GetElementAsync(request.Route, cancellationToken).ConfigureAwait(false), "trades");

    public async Task<IMultiPage<IBar>> GetHistoricalBarsAsync(HistoricalBarsRequest request, CancellationToken cancellationToken = default)
        => MultiPage<IBar, JsonBar>(await GetElementAsync(request.Route, cancellationToken).ConfigureAwait(false), "bars");
}

internal sealed class AlpacaCryptoDataClient(Uri baseAddress, SecurityKey key) : RestClient(baseAddress, key), IAlpacaCryptoDataClient
{
    public async Task<IReadOnlyDictionary<string, IQuote>> ListLatestQuotesAsync(LatestDataListRequest request, CancellationToken cancellationToken = default)
        => BySymbol<IQuote>(await GetElementAsync(request.Route("quotes"), cancellationToken).ConfigureAwait(false), "quotes", WithSymbol<JsonQuote>);

    public async Task<IReadOnlyDictionary<string, ITrade>> ListLatestTradesAsync(LatestDataListRequest request, CancellationToken cancellationToken = default)
        => BySymbol<ITrade>(await GetElementAsync(request.Route("trades"), cancellationToken).ConfigureAwait(false), "trades", WithSymbol<JsonTrade>);

    public async Task<IReadOnlyDictionary<string, IOrderBook>> ListLatestOrderBooksAsync(LatestOrderBooksRequest request, CancellationToken cancellationToken = default)
        => BySymbol<IOrderBook>(await GetElementAsync(request.Route, cancellationToken).ConfigureAwait(false), "orderbooks", WithSymbol<JsonOrderBook>);

    public async Task<IMultiPage<ITrade>> GetHistoricalTradesAsync(HistoricalCryptoTradesRequest request, CancellationToken cancellationToken = default)
        => MultiPage<ITrade, JsonTrade>(await GetElementAsync(request.Route, cancellationToken).ConfigureAwait(false), "trades");

    public async Task<IMultiPage<IBar>> GetHistoricalBarsAsync(HistoricalCryptoBarsRequest request, CancellationToken cancellationToken = default)
        => MultiPage<IBar, JsonBar>(await GetElementAsync(request.Route, cancellationToken).ConfigureAwait(false), "bars");
}

internal sealed class AlpacaOptionsDataClient(Uri baseAddress, SecurityKey key) : RestClient(baseAddress, key), IAlpacaOptionsDataClient
{
}
