// Stands in for: the Alpha Vantage REST service (GET /query?function=...&apikey=..., and the physical/digital currency
// list CSVs). A small server on 127.0.0.1 (free port) holding currencies, coins, stocks, exchange rates and bar series:
// SYMBOL_SEARCH matches stocks by symbol or name; CURRENCY_EXCHANGE_RATE and GLOBAL_QUOTE answer JSON from the held
// rates and quotes; the TIME_SERIES_*, FX_* and DIGITAL_CURRENCY_* functions answer the held bars of the asked symbol,
// pair and interval as CSV (datatype=csv), newest first. A wrong key, an unknown function or series answers the JSON
// "Error Message" body with status 200, as the service does.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace AlphaVantageServer;

public sealed class AlphaVantageTestServer : LocalServer
{
    public sealed record Bar(DateTime Time, double Open, double High, double Low, double Close, double Volume);
    public sealed record Stock(string Symbol, string Name, string Currency, double Price, double Open, double High, double Low, double PreviousClose, double Volume);

    private const string CsvType = "text/csv";
    private readonly string apiKey;
    private readonly List<(string Code, string Name)> currencies = new();
    private readonly List<(string Code, string Name)> coins = new();
    private readonly ConcurrentDictionary<string, Stock> stocks = new();
    private readonly ConcurrentDictionary<string, (double Bid, double Ask)> rates = new();
    private readonly ConcurrentDictionary<string, List<Bar>> series = new();
    private int requests;

    public AlphaVantageTestServer(string apiKey) => this.apiKey = apiKey;

    public string QueryUrl => HttpUrl + "/query";
    public string CurrencyListUrl => HttpUrl + "/physical_currency_list.csv";
    public string CoinListUrl => HttpUrl + "/digital_currency_list.csv";

    /// <summary>How many /query requests were answered.</summary>
    public int Requests => requests;

    public void AddCurrency(string code, string name) => currencies.Add((code, name));
    public void AddCoin(string code, string name) => coins.Add((code, name));
    public void AddStock(Stock stock) => stocks[stock.Symbol] = stock;
    public void SetRate(string from, string to, double bid, double ask) => rates[from + "/" + to] = (bid, ask);

    /// <summary>Holds bars of a series: function, symbol (a stock, or "FROM/TO" for FX and crypto), interval ("" for none).</summary>
    public void AddBars(string function, string symbol, string interval, params Bar[] bars)
        => series.GetOrAdd(Key(function, symbol, interval), _ => new List<Bar>()).AddRange(bars);

    private static string Key(string function, string symbol, string interval) => function + "|" + symbol + "|" + (interval ?? "");

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        if (request.Path == "/physical_currency_list.csv")
            return List("currency code,currency name", currencies);
        if (request.Path == "/digital_currency_list.csv")
            return List("currency code,currency name", coins);
        if (request.Path != "/query")
            return new HttpResponseData(404, "{}");

        Interlocked.Increment(ref requests);
        var q = request.QueryParameters;
        string P(string name) => q.TryGetValue(name, out var v) ? v : null;
        if (P("apikey") != apiKey)
            return Error("the API key is invalid");

        var function = P("function") ?? string.Empty;
        switch (function)
        {
            case "SYMBOL_SEARCH":
                var keywords = P("keywords") ?? string.Empty;
                var matches = new JsonArray();
                foreach (var s in stocks.Values.Where(s => s.Symbol.Contains(keywords, StringComparison.OrdinalIgnoreCase) || s.Name.Contains(keywords, StringComparison.OrdinalIgnoreCase)))
                    matches.Add(new JsonObject { ["1. symbol"] = s.Symbol, ["2. name"] = s.Name, ["3. type"] = "Equity", ["8. currency"] = s.Currency, ["9. matchScore"] = s.Symbol.Equals(keywords, StringComparison.OrdinalIgnoreCase) ? "1.0000" : "0.5000" });
                return Json(new JsonObject { ["bestMatches"] = matches });
            case "CURRENCY_EXCHANGE_RATE":
                var from = P("from_currency");
                var to = P("to_currency");
                if (!rates.TryGetValue(from + "/" + to, out var rate))
                    return Error("Invalid API call.");
                return Json(new JsonObject
                {
                    ["Realtime Currency Exchange Rate"] = new JsonObject
                    {
                        ["1. From_Currency Code"] = from, ["3. To_Currency Code"] = to,
                        ["5. Exchange Rate"] = N((rate.Bid + rate.Ask) / 2), ["6. Last Refreshed"] = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"),
                        ["7. Time Zone"] = "UTC", ["8. Bid Price"] = N(rate.Bid), ["9. Ask Price"] = N(rate.Ask)
                    }
                });
            case "GLOBAL_QUOTE":
                if (!stocks.TryGetValue(P("symbol") ?? string.Empty, out var st))
                    return Json(new JsonObject { ["Global Quote"] = new JsonObject() });
                return Json(new JsonObject
                {
                    ["Global Quote"] = new JsonObject
                    {
                        ["01. symbol"] = st.Symbol, ["02. open"] = N(st.Open), ["03. high"] = N(st.High), ["04. low"] = N(st.Low),
                        ["05. price"] = N(st.Price), ["06. volume"] = N(st.Volume), ["08. previous close"] = N(st.PreviousClose),
                        ["09. change"] = N(st.Price - st.PreviousClose)
                    }
                });
        }

        string symbol;
        string header;
        if (function.StartsWith("TIME_SERIES_"))
        {
            symbol = P("symbol");
            header = "timestamp,open,high,low,close,volume";
        }
        else if (function.StartsWith("FX_"))
        {
            symbol = P("from_symbol") + "/" + P("to_symbol");
            header = "timestamp,open,high,low,close";
        }
        else if (function.StartsWith("DIGITAL_CURRENCY_"))
        {
            symbol = P("symbol") + "/" + P("market");
            header = "timestamp,open (market),high (market),low (market),close (market),open (USD),high (USD),low (USD),close (USD),volume,market cap (USD)";
        }
        else
            return Error("Invalid API call.");

        var intraday = function.EndsWith("_INTRADAY");
        if (intraday && string.IsNullOrEmpty(P("interval")))
            return Error("Invalid API call.");
        if (P("datatype") != "csv" || !series.TryGetValue(Key(function, symbol, intraday ? P("interval") : ""), out var bars))
            return Error("Invalid API call.");

        var text = new StringBuilder(header).Append("\r\n");
        lock (bars)
            foreach (var b in bars.OrderByDescending(b => b.Time))
            {
                var time = intraday ? b.Time.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : b.Time.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                var ohlc = string.Join(",", N(b.Open), N(b.High), N(b.Low), N(b.Close));
                text.Append(time).Append(',').Append(ohlc);
                if (function.StartsWith("TIME_SERIES_"))
                    text.Append(',').Append(N(b.Volume));
                else if (function.StartsWith("DIGITAL_CURRENCY_"))
                    text.Append(',').Append(ohlc).Append(',').Append(N(b.Volume)).Append(',').Append(N(b.Volume * b.Close));
                text.Append("\r\n");
            }
        return new HttpResponseData(200, text.ToString(), CsvType);
    }

    private static string N(double value) => value.ToString(CultureInfo.InvariantCulture);

    private static HttpResponseData Json(JsonObject body) => new(200, body.ToJsonString());

    private static HttpResponseData Error(string message) => Json(new JsonObject { ["Error Message"] = message });

    private static HttpResponseData List(string header, List<(string Code, string Name)> rows)
        => new(200, header + "\r\n" + string.Concat(rows.Select(r => r.Code + "," + r.Name + "\r\n")), CsvType);
}
