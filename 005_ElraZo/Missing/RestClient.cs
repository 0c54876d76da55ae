// RestClient: the blocking calls ElraZo.cs makes with the vendor's HttpClient as first argument. Absent from the
// repository; written from its callers, each passing on to the part's NorbefenHttpClientExtensions over the same
// client (the client's BaseAddress chooses the server).
using System.Net.Http;
using ElraZo.RestApi.Models.Account.Balances;
using ElraZo.RestApi.Models.Account.Profile;
using ElraZo.RestApi.Models.MarketData.History.HistoricalQuotes;
using ElraZo.RestApi.Models.MarketData.History.TimeSales;
using ElraZo.RestApi.Models.MarketData.Quote;
using ElraZo.RestApi.Models.MarketData.Symbols;
using ElraZo.RestApi.Models.Streaming;

namespace ElraZo.RestApi
{
    internal static class RestClient
    {
        /// <summary>Looks the query up among the securities of the given exchanges and types.</summary>
        internal static SecuritiesRootObject SearchSymbols(HttpClient client, string query, string exchanges, string types, CancellationToken token)
            => client.LookupSymbols(exchanges, types, query, token);

        internal static OptionExpirationsRootobject GetExpirations(HttpClient client, string underlier)
            => client.GetOptionExpirations(underlier);

        internal static OptionChainRootObject GetOptionChains(HttpClient client, string underlier, DateTime expiration)
            => client.GetOptionChain(underlier, expiration);

        internal static TimeSalesRootObject GetTimeSales(HttpClient client, string symbol, string interval, DateTime start, DateTime end, string sessionFilter, CancellationToken token)
            => client.GetTimeSales(symbol, interval, start, end, sessionFilter, token);

        /// <summary>Daily, weekly or monthly bars of the symbol between the two dates.</summary>
        internal static HistoricalQuotesRootObject GetHistory(HttpClient client, string symbol, string interval, DateTime start, DateTime end, CancellationToken token)
            => client.GetHistoricalQuotes(symbol, interval, start, end, token);

        /// <summary>A new market streaming session.</summary>
        internal static CreateStreamingSessionResponse CreateStreamingSession(HttpClient client, CancellationToken token)
            => client.CreateMarketStreamingSession(token);

        internal static QuoteRootObject GetQuotes(HttpClient client, string[] symbols, bool greeks, CancellationToken token)
            => client.GetQuotes(symbols, greeks, token);

        internal static ProfileRootObject GetProfile(HttpClient client, CancellationToken token)
            => client.GetUserProfile(token);

        internal static BalanceRootObject GetBalances(HttpClient client, string accountId, CancellationToken token)
            => client.GetBalances(accountId, token);
    }
}
