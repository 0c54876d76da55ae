// Stands in for: the financial data service's REST API v3 that 035's Quandl vendor calls (QuandlAPIClient):
// GET /api/v3/databases.json (pages of database codes; page, per_page, default 100 a page),
// GET /api/v3/datasets.json (datasets whose code or name holds "query", optionally of one database_code; 100 a page,
// meta.next_page null on the last) and GET /api/v3/datasets/{database}/{dataset}.json (the daily rows between
// start_date and end_date, collapsed to weekly/monthly/quarterly/annual bars stamped with the period's last day,
// order asc or desc; values as strings). A wrong api_key or an unknown dataset answers status 400/404 with
// {"quandl_error":{code,message}}. A small server on 127.0.0.1 on a free port.
using System.Globalization;
using System.Net;
using System.Text.Json.Nodes;
using ExchangeServers;

namespace QuandlServer;

public sealed class QuandlTestServer : LocalServer
{
    public sealed record Row(DateTime Date, double Open, double High, double Low, double Close, double Volume);

    private const int PageSize = 100;
    private readonly string apiKey;
    private readonly List<string> databases = new();
    private readonly List<(string Database, string Dataset, string Name, string[] Columns, List<Row> Rows)> datasets = new();

    private int requests;

    public QuandlTestServer(string apiKey) => this.apiKey = apiKey;

    /// <summary>How many requests were answered.</summary>
    public int Requests => requests;

    public string DatabasesUrl => HttpUrl + "/api/v3/databases.json";
    public string DatasetsUrl => HttpUrl + "/api/v3/datasets.json";
    public string HistoryUrl => HttpUrl + "/api/v3/datasets/";

    public void AddDatabase(string code) => databases.Add(code);

    /// <summary>Holds a dataset; columns name the row values in order Date, Open, High, Low, Close, Volume.</summary>
    public void AddDataset(string database, string dataset, string name, params Row[] rows)
        => AddDataset(database, dataset, name, new[] { "Date", "Open", "High", "Low", "Close", "Volume" }, rows);

    public void AddDataset(string database, string dataset, string name, string[] columns, params Row[] rows)
        => datasets.Add((database, dataset, name, columns, rows.OrderBy(r => r.Date).ToList()));

    protected override HttpResponseData OnHttp(HttpRequestData request)
    {
        Interlocked.Increment(ref requests);
        // The same key (exclude[]) comes several times, so the query is read here.
        var q = new Dictionary<string, string>();
        foreach (var pair in (request.Query ?? "").Split('&', StringSplitOptions.RemoveEmptyEntries))
        {
            var kv = pair.Split('=', 2);
            q[WebUtility.UrlDecode(kv[0])] = kv.Length > 1 ? WebUtility.UrlDecode(kv[1]) : "";
        }
        string P(string name) => q.TryGetValue(name, out var v) ? v : null;

        if (P("api_key") != apiKey)
            return Error(400, "QEAx01", "We could not recognize your API key.");
        var page = int.TryParse(P("page"), out var p) ? p : 1;

        if (request.Path == "/api/v3/databases.json")
        {
            var perPage = int.TryParse(P("per_page"), out var pp) ? pp : PageSize;
            var list = new JsonArray(databases.Skip((page - 1) * perPage).Take(perPage)
                .Select(d => (JsonNode)new JsonObject { ["database_code"] = d }).ToArray());
            return Ok(new JsonObject { ["databases"] = list, ["meta"] = Meta(page, databases.Count, perPage) });
        }
        if (request.Path == "/api/v3/datasets.json")
        {
            var query = P("query") ?? "";
            var found = datasets.Where(d => (P("database_code") == null || d.Database == P("database_code"))
                                            && (d.Dataset.Contains(query, StringComparison.OrdinalIgnoreCase) || d.Name.Contains(query, StringComparison.OrdinalIgnoreCase))).ToList();
            var list = new JsonArray(found.Skip((page - 1) * PageSize).Take(PageSize)
                .Select(d => (JsonNode)new JsonObject { ["dataset_code"] = d.Dataset, ["database_code"] = d.Database, ["name"] = d.Name }).ToArray());
            return Ok(new JsonObject { ["datasets"] = list, ["meta"] = Meta(page, found.Count, PageSize) });
        }
        if (request.Path.StartsWith("/api/v3/datasets/") && request.Path.EndsWith(".json"))
        {
            var parts = request.Path["/api/v3/datasets/".Length..^".json".Length].Split('/');
            var set = datasets.FirstOrDefault(d => parts.Length == 2 && d.Database == parts[0] && d.Dataset == parts[1]);
            if (set.Rows == null)
                return Error(404, "QECx02", "You have submitted an incorrect Quandl code.");
            var from = DateTime.TryParse(P("start_date"), CultureInfo.InvariantCulture, out var f) ? f : DateTime.MinValue;
            var to = DateTime.TryParse(P("end_date"), CultureInfo.InvariantCulture, out var t) ? t : DateTime.MaxValue;
            var collapse = P("collapse") ?? "none";
            var rows = Collapse(set.Rows.Where(r => r.Date >= from && r.Date <= to), collapse).ToList();
            if (P("order") != "asc")
                rows.Reverse();
            var data = new JsonArray(rows.Select(r => (JsonNode)new JsonArray(
                r.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), S(r.Open), S(r.High), S(r.Low), S(r.Close), S(r.Volume))).ToArray());
            var columns = new JsonArray(set.Columns.Select(c => (JsonNode)c).ToArray());
            return Ok(new JsonObject
            {
                ["dataset"] = new JsonObject { ["column_names"] = columns, ["data"] = data, ["collapse"] = collapse, ["order"] = P("order"), ["database_id"] = "1" }
            });
        }
        return Error(404, "QEPx04", "You have submitted an incorrect URL.");
    }

    private static IEnumerable<Row> Collapse(IEnumerable<Row> rows, string collapse)
    {
        Func<DateTime, DateTime> end = collapse switch
        {
            "weekly" => d => d.AddDays((7 - (int)d.DayOfWeek) % 7),
            "monthly" => d => new DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month)),
            "quarterly" => d => { var m = (d.Month - 1) / 3 * 3 + 3; return new DateTime(d.Year, m, DateTime.DaysInMonth(d.Year, m)); },
            "annual" => d => new DateTime(d.Year, 12, 31),
            _ => null
        };
        if (end == null)
            return rows;
        return rows.GroupBy(r => end(r.Date)).Select(g => new Row(g.Key, g.First().Open, g.Max(r => r.High), g.Min(r => r.Low), g.Last().Close, g.Sum(r => r.Volume)));
    }

    private static JsonNode S(double value) => value.ToString(CultureInfo.InvariantCulture);

    private static JsonObject Meta(int page, int count, int perPage)
    {
        var pages = Math.Max(1, (count + perPage - 1) / perPage);
        return new JsonObject { ["current_page"] = page, ["next_page"] = page < pages ? page + 1 : null, ["total_pages"] = pages, ["total_count"] = count };
    }

    private static HttpResponseData Ok(JsonObject body) => new(200, body.ToJsonString());

    private static HttpResponseData Error(int status, string code, string message)
        => new(status, new JsonObject { ["quandl_error"] = new JsonObject { ["code"] = code, ["message"] = message } }.ToJsonString());
}
