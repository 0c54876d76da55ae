/*
 * Exposes the REST endpoints as synchronous HttpClient extension methods. Each method except
 * Send<T> packs its arguments into a NameValueCollection of query parameters, or passes none, and
 * hands them to the private Send<T> with an HTTP verb and a relative path. Send<T> joins the path
 * to the client's BaseAddress and encodes the parameters as the query string. It then blocks on
 * the request, turns a failed status into an Exception carrying the server's message, and
 * otherwise deserializes the JSON body into T. No request body is ever set, so POST and PUT calls
 * also carry their data in the URL, and BaseAddress must be set or the UriBuilder constructor in
 * Send throws.
 */
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Net.Http;
using System.Net.Http.Json;
using System.Threading;
using ElraZo.RestApi.Models.Account.Balances;
using ElraZo.RestApi.Models.Account.GainLoss;
using ElraZo.RestApi.Models.Account.History;
using ElraZo.RestApi.Models.Account.Orders;
using ElraZo.RestApi.Models.Account.Position;
using ElraZo.RestApi.Models.Account.Profile;
using ElraZo.RestApi.Models.Exception;
using ElraZo.RestApi.Models.Fundamentals;
using ElraZo.RestApi.Models.MarketData.Calendar;
using ElraZo.RestApi.Models.MarketData.History.HistoricalQuotes;
using ElraZo.RestApi.Models.MarketData.History.TimeSales;
using ElraZo.RestApi.Models.MarketData.Quote;
using ElraZo.RestApi.Models.MarketData.Symbols;
using ElraZo.RestApi.Models.Streaming;
using ElraZo.RestApi.Models.Trading;

namespace ElraZo.RestApi;

internal static class NorbefenHttpClientExtensions
{
    /// <summary>
    /// Makes a bare POST with no parameters and returns the parsed session response; the account
    /// variant below differs only in its path.
    /// </summary>
    internal static CreateStreamingSessionResponse CreateMarketStreamingSession(this HttpClient client, CancellationToken token)
    {
        return Send<CreateStreamingSessionResponse>(client, HttpMethod.Post, "v1/markets/events/session", null, token);
    }

    internal static CreateStreamingSessionResponse CreateAccountStreamingSession(this HttpClient client, CancellationToken token)
    {
        return Send<CreateStreamingSessionResponse>(client, HttpMethod.Post, "v1/accounts/events/session", null, token);
    }

    /// <summary>
    /// All three values are added unconditionally, and Send URL-encodes them, so a query containing
    /// a space goes out with '+' in its place.
    /// </summary>
    internal static SecuritiesRootObject LookupSymbols(this HttpClient client, string exchanges, string types, string query, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection
        {
            { "exchanges", exchanges },
            { "types", types },
            { "q", query }
        };
        return Send<SecuritiesRootObject>(client, HttpMethod.Get, "v1/markets/lookup", parameters, token);
    }

    /// <summary>
    /// bool.ToString() yields "True" or "False", so the defaults send
    /// includeAllRoots=False&amp;strikes=False. This path starts with a slash while most others
    /// don't; UriBuilder adds the leading slash when it is missing, so both forms end up as the
    /// same root-relative URL.
    /// </summary>
    internal static OptionExpirationsRootobject GetOptionExpirations(this HttpClient client, string symbol, bool includeAllRoots = false, bool strikes = false, CancellationToken token = default)
    {
        NameValueCollection parameters = new NameValueCollection
        {
            { "symbol", symbol },
            { "includeAllRoots", includeAllRoots.ToString() },
            { "strikes", strikes.ToString() }
        };
        return Send<OptionExpirationsRootobject>(client, HttpMethod.Get, "/v1/markets/options/expirations", parameters, token);
    }

    /// <summary>
    /// Only the year, month and day of expiration are sent, so any time of day is dropped; greeks
    /// follows the same True/False form as the other flags.
    /// </summary>
    internal static OptionChainRootObject GetOptionChain(this HttpClient client, string symbol, DateTime expiration, bool greeks = false, CancellationToken token = default)
    {
        NameValueCollection parameters = new NameValueCollection
        {
            { "symbol", symbol },
            { "expiration", expiration.ToString("yyyy-MM-dd") },
            { "greeks", greeks.ToString() }
        };
        return Send<OptionChainRootObject>(client, HttpMethod.Get, "v1/markets/options/chains", parameters, token);
    }

    /// <summary>
    /// Year and month go out as plain integers with no range check, so a month such as 13 reaches
    /// the server as given.
    /// </summary>
    internal static CalendarRootObject GetMarketCalendar(this HttpClient client, int year, int month, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection
        {
            { "year", year.ToString() },
            { "month", month.ToString() }
        };
        return Send<CalendarRootObject>(client, HttpMethod.Get, "v1/markets/calendar", parameters, token);
    }

    /// <summary>
    /// start and end are cut to the day with yyyy-MM-dd, unlike GetTimeSales, which keeps hours and
    /// minutes.
    /// </summary>
    internal static HistoricalQuotesRootObject GetHistoricalQuotes(this HttpClient client, string symbol, string interval, DateTime start, DateTime end, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection
        {
            { "symbol", symbol },
            { "interval", interval },
            { "start", start.ToString("yyyy-MM-dd") },
            { "end", end.ToString("yyyy-MM-dd") }
        };
        return Send<HistoricalQuotesRootObject>(client, HttpMethod.Get, "v1/markets/history", parameters, token);
    }

    /// <summary>
    /// Times keep the minute on a 24-hour clock in the invariant culture; the space between date
    /// and time becomes '+' when Send encodes the query.
    /// </summary>
    internal static TimeSalesRootObject GetTimeSales(this HttpClient client, string symbol, string interval, DateTime start, DateTime end, string sessionFilter, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection
        {
            { "symbol", symbol },
            { "interval", interval },
            { "start", start.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) },
            { "end", end.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) },
            { "session_filter", sessionFilter }
        };
        return Send<TimeSalesRootObject>(client, HttpMethod.Get, "/v1/markets/timesales", parameters, token);
    }

    internal static ProfileRootObject GetUserProfile(this HttpClient client, CancellationToken token)
    {
        return Send<ProfileRootObject>(client, HttpMethod.Get, "v1/user/profile", null, token);
    }

    /// <summary>
    /// accountId is concatenated into the path as given, with no checking; the positions, orders,
    /// history and gain/loss calls build their paths the same way.
    /// </summary>
    internal static BalanceRootObject GetBalances(this HttpClient client, string accountId, CancellationToken token)
    {
        return Send<BalanceRootObject>(client, HttpMethod.Get, "v1/accounts/" + accountId + "/balances", null, token);
    }

    internal static PositionsRootObject GetPositions(this HttpClient client, string accountId, CancellationToken token)
    {
        return Send<PositionsRootObject>(client, HttpMethod.Get, "v1/accounts/" + accountId + "/positions", null, token);
    }

    internal static OrdersRootObject GetOrders(this HttpClient client, string accountId, CancellationToken token)
    {
        NameValueCollection nameValueCollection = new NameValueCollection();
        // includeTags is always sent as "True", so every order list is requested with tags.
        nameValueCollection["includeTags"] = bool.TrueString;
        return Send<OrdersRootObject>(client, HttpMethod.Get, "v1/accounts/" + accountId + "/orders", nameValueCollection, token);
    }

    /// <summary>
    /// Fetches one order by id; the body is parsed as Orders rather than OrdersRootObject, so the
    /// JSON must have that shape.
    /// </summary>
    internal static Orders GetOrder(this HttpClient client, string accountId, string orderId, CancellationToken token)
    {
        return Send<Orders>(client, HttpMethod.Get, "v1/accounts/" + accountId + "/orders/" + orderId, null, token);
    }

    /// <summary>
    /// Each filter is added only when it differs from its default. A null or empty activityType,
    /// default(DateTime) for start or end, and 0 for limit or page are all left out. For example,
    /// limit 25 with page 0 sends only limit=25, and negative numbers are sent as given.
    /// </summary>
    internal static HistoryRootObject GetHistory(this HttpClient client, string accountId, string activityType, DateTime start, DateTime end, int limit, int page, CancellationToken token)
    {
        NameValueCollection nameValueCollection = new NameValueCollection();
        if (!string.IsNullOrEmpty(activityType))
        {
            nameValueCollection["type"] = activityType;
        }

        if (start != default(DateTime))
        {
            nameValueCollection["start"] = start.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        if (end != default(DateTime))
        {
            nameValueCollection["end"] = end.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        if (limit != 0)
        {
            nameValueCollection["limit"] = limit.ToString(CultureInfo.InvariantCulture);
        }

        if (page != 0)
        {
            nameValueCollection["page"] = page.ToString(CultureInfo.InvariantCulture);
        }

        return Send<HistoryRootObject>(client, HttpMethod.Get, "v1/accounts/" + accountId + "/history", nameValueCollection, token);
    }

    /// <summary>
    /// Follows the same omission rules as GetHistory, but has no activity-type filter.
    /// </summary>
    internal static GainLossRootObject GetGainLoss(this HttpClient client, string accountId, DateTime start, DateTime end, int limit, int page, CancellationToken token)
    {
        NameValueCollection nameValueCollection = new NameValueCollection();
        if (start != default(DateTime))
        {
            nameValueCollection["start"] = start.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        if (end != default(DateTime))
        {
            nameValueCollection["end"] = end.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
        }

        if (limit != 0)
        {
            nameValueCollection["limit"] = limit.ToString(CultureInfo.InvariantCulture);
        }

        if (page != 0)
        {
            nameValueCollection["page"] = page.ToString(CultureInfo.InvariantCulture);
        }

        return Send<GainLossRootObject>(client, HttpMethod.Get, "v1/accounts/" + accountId + "/gainloss", nameValueCollection, token);
    }

    /// <summary>
    /// price and stop use double.NaN to mean "not given": a NaN is left out, while any other value,
    /// 0 included, is sent. Every other field, including preview as True or False, is always sent.
    /// </summary>
    internal static OrderResponseRootObject PlaceOrder(this HttpClient client, string accountId, string orderClass, string symbol, string side, int quantity, string type, string duration, double price, double stop, string optionSymbol, bool preview, CancellationToken token)
    {
        NameValueCollection nameValueCollection = new NameValueCollection
        {
            { "account_id", accountId },
            { "class", orderClass },
            { "symbol", symbol },
            { "side", side },
            {
                "quantity",
                quantity.ToString(CultureInfo.InvariantCulture)
            },
            { "type", type },
            {
                "duration",
                duration
            },
            {
                "preview",
                preview.ToString()
            }
        };
        if (!double.IsNaN(price))
        {
            // The invariant culture keeps the decimal point, so 12.5 is sent as 12.5 even under a
            // culture whose decimal separator is a comma.
            nameValueCollection["price"] = price.ToString(CultureInfo.InvariantCulture);
        }

        if (!double.IsNaN(stop))
        {
            nameValueCollection["stop"] = stop.ToString(CultureInfo.InvariantCulture);
        }

        // A null or empty option symbol is omitted, which is how an order without an option leg is
        // sent.
        if (!string.IsNullOrEmpty(optionSymbol))
        {
            nameValueCollection["option_symbol"] = optionSymbol;
        }

        // account_id travels twice, once in the path and once as a query pair, because Send puts
        // every parameter in the URL.
        return Send<OrderResponseRootObject>(client, HttpMethod.Post, "v1/accounts/" + accountId + "/orders", nameValueCollection, token);
    }

    /// <summary>
    /// Works like the other overload, except that it always adds tag and sends no preview parameter
    /// at all.
    /// </summary>
    internal static OrderResponseRootObject PlaceOrder(this HttpClient client, string accountId, string orderClass, string symbol, string tag, string side, int quantity, string type, string duration, double price, double stop, string optionSymbol, bool preview, CancellationToken token)
    {
        NameValueCollection nameValueCollection = new NameValueCollection
        {
            { "account_id", accountId },
            { "class", orderClass },
            { "symbol", symbol },
            { "tag", tag },
            { "side", side },
            {
                "quantity",
                quantity.ToString(CultureInfo.InvariantCulture)
            },
            {
                "type",
                type
            },
            { "duration", duration }
        };
        if (!double.IsNaN(price))
        {
            nameValueCollection["price"] = price.ToString(CultureInfo.InvariantCulture);
        }

        if (!double.IsNaN(stop))
        {
            nameValueCollection["stop"] = stop.ToString(CultureInfo.InvariantCulture);
        }

        if (!string.IsNullOrEmpty(optionSymbol))
        {
            nameValueCollection["option_symbol"] = optionSymbol;
        }

        return Send<OrderResponseRootObject>(client, HttpMethod.Post, "v1/accounts/" + accountId + "/orders", nameValueCollection, token);
    }

    /// <summary>
    /// Uses PUT on the order's own path. type and duration are always sent, price and stop follow
    /// the same NaN rule as PlaceOrder, and the account id appears only in the path.
    /// </summary>
    internal static OrderResponseRootObject ModifyOrder(this HttpClient client, string accountId, string orderId, string type, string duration, double price, double stop, CancellationToken token)
    {
        NameValueCollection nameValueCollection = new NameValueCollection
        {
            {
                "type",
                type
            },
            { "duration", duration }
        };
        if (!double.IsNaN(price))
        {
            nameValueCollection["price"] = price.ToString(CultureInfo.InvariantCulture);
        }

        if (!double.IsNaN(stop))
        {
            nameValueCollection["stop"] = stop.ToString(CultureInfo.InvariantCulture);
        }

        return Send<OrderResponseRootObject>(client, HttpMethod.Put, "v1/accounts/" + accountId + "/orders/" + orderId, nameValueCollection, token);
    }

    /// <summary>
    /// Sends DELETE with no parameters; the reply is parsed as the same order response type used
    /// for placing and modifying orders.
    /// </summary>
    internal static OrderResponseRootObject CancelOrder(this HttpClient client, string accountId, string orderId, CancellationToken token)
    {
        return Send<OrderResponseRootObject>(client, HttpMethod.Delete, "v1/accounts/" + accountId + "/orders/" + orderId, null, token);
    }

    /// <summary>
    /// The symbols are joined with commas, so {"A","B"} becomes A,B before Send percent-encodes it.
    /// An empty array sends an empty symbols value, and a null array throws from string.Join.
    /// </summary>
    internal static QuoteRootObject GetQuotes(this HttpClient client, string[] symbols, bool greeks, CancellationToken token)
    {
        NameValueCollection nameValueCollection = new NameValueCollection
        {
            {
                "symbols",
                string.Join(",", symbols)
            },
            {
                "greeks",
                greeks.ToString()
            }
        };
        return Send<QuoteRootObject>(client, HttpMethod.Get, "v1/markets/quotes", nameValueCollection, token);
    }

    /// <summary>
    /// The body must be a top-level JSON array, one report per element. This method and the six
    /// below differ only in table type and in their path under beta/ rather than v1/.
    /// </summary>
    internal static FundamentalReportRootObject<PriceStatisticsTables>[] GetPriceStatistics(this HttpClient client, string[] symbols, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection { { "symbols", string.Join("%2C", symbols) } };
        return Send<FundamentalReportRootObject<PriceStatisticsTables>[]>(client, HttpMethod.Get, "beta/markets/fundamentals/statistics", parameters, token);
    }

    internal static FundamentalReportRootObject<DividendsTables>[] GetDividends(this HttpClient client, string[] symbols, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection { { "symbols", string.Join("%2C", symbols) } };
        return Send<FundamentalReportRootObject<DividendsTables>[]>(client, HttpMethod.Get, "beta/markets/fundamentals/dividends", parameters, token);
    }

    internal static FundamentalReportRootObject<CorporateCalendarTables>[] GetCorporateCalendars(this HttpClient client, string[] symbols, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection { { "symbols", string.Join("%2C", symbols) } };
        return Send<FundamentalReportRootObject<CorporateCalendarTables>[]>(client, HttpMethod.Get, "beta/markets/fundamentals/calendars", parameters, token);
    }

    internal static FundamentalReportRootObject<CompanyProfileTable>[] GetCompanyProfiles(this HttpClient client, string[] symbols, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection { { "symbols", string.Join("%2C", symbols) } };
        return Send<FundamentalReportRootObject<CompanyProfileTable>[]>(client, HttpMethod.Get, "beta/markets/fundamentals/company", parameters, token);
    }

    internal static FundamentalReportRootObject<RatioTable>[] GetRatios(this HttpClient client, string[] symbols, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection { { "symbols", string.Join("%2C", symbols) } };
        return Send<FundamentalReportRootObject<RatioTable>[]>(client, HttpMethod.Get, "beta/markets/fundamentals/ratios", parameters, token);
    }

    internal static FundamentalReportRootObject<CorporateActionInformationTable>[] GetCorporateActions(this HttpClient client, string[] symbols, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection { { "symbols", string.Join("%2C", symbols) } };
        return Send<FundamentalReportRootObject<CorporateActionInformationTable>[]>(client, HttpMethod.Get, "beta/markets/fundamentals/corporate_actions", parameters, token);
    }

    internal static FundamentalReportRootObject<FinancialInformationTable>[] GetFinancials(this HttpClient client, string[] symbols, CancellationToken token)
    {
        NameValueCollection parameters = new NameValueCollection { { "symbols", string.Join("%2C", symbols) } };
        return Send<FundamentalReportRootObject<FinancialInformationTable>[]>(client, HttpMethod.Get, "beta/markets/fundamentals/financials", parameters, token);
    }

    /// <summary>
    /// Performs one blocking round trip and either returns the parsed body or throws; every
    /// endpoint method above goes through here.
    /// </summary>
    private static T Send<T>(HttpClient client, HttpMethod method, string path, NameValueCollection parameters, CancellationToken token)
    {
        // Setting Path replaces any path in BaseAddress, so only its scheme, host and port carry
        // over, plus its query when no parameters are given.
        UriBuilder uriBuilder = new UriBuilder(client.BaseAddress)
        {
            Path = path
        };
        if (parameters != null)
        {
            // ParseQueryString(string.Empty) returns the HttpUtility collection whose ToString
            // URL-encodes the pairs and joins them with '&'. A plain NameValueCollection's
            // ToString would give only the type name.
            NameValueCollection nameValueCollection = System.Web.HttpUtility.ParseQueryString(string.Empty);
            // Add copies every pair into the encoding collection, leaving the caller's collection
            // as it was.
            nameValueCollection.Add(parameters);
            uriBuilder.Query = nameValueCollection.ToString();
        }

        // With the default completion option, the call blocks until headers and body are read;
        // cancelling token ends the wait with an OperationCanceledException.
        HttpResponseMessage httpResponseMessage = client.Send(new HttpRequestMessage(method, uriBuilder.Uri), token);
        // Catches a cancellation that arrives after the response is back, so no result is parsed
        // for a cancelled call.
        token.ThrowIfCancellationRequested();
        // A non-2xx status becomes a plain Exception, and the response's media type decides where
        // its message comes from.
        if (!httpResponseMessage.IsSuccessStatusCode)
        {
            switch (httpResponseMessage.Content.Headers.ContentType?.MediaType)
            {
            case "application/json":
                // The fault string of the parsed fault object becomes the message; because .Result
                // blocks on the read, a read or parse failure arrives wrapped in an
                // AggregateException.
                throw new Exception(httpResponseMessage.Content.ReadFromJsonAsync<FaultRootObject>(token).Result.Fault.FaultString);
            case "application/xml":
            {
                using Stream stream = httpResponseMessage.Content.ReadAsStream(token);
                using StreamReader streamReader = new StreamReader(stream);
                // XML error bodies are not parsed; the whole body text becomes the message.
                throw new Exception(streamReader.ReadToEnd());
            }
            default:
                // Any other or missing content type falls back to the reason phrase, or to the
                // status code name such as NotFound when there is none.
                throw new Exception(httpResponseMessage.ReasonPhrase ?? httpResponseMessage.StatusCode.ToString());
            }
        }

        // ReadFromJsonAsync uses the web defaults, so property names match case-insensitively. A
        // JSON null body returns null, and errors surface through .Result wrapped in
        // AggregateException.
        return httpResponseMessage.Content.ReadFromJsonAsync<T>(token).Result;
    }
}
