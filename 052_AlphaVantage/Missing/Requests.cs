using System.Threading;
using AlphaVantage.Net;

// The request classes the vendor calls, absent from the repository: each joins the call to the part's own client
// (AlphaVantage.Net.APIClient, Assets), which holds the requests under other names.
namespace AlphaVantageVendor
{
    internal static class Commodities
    {
        public static Assets Load(string url)
        {
            var assets = new Assets();
            assets.Get(url);
            return assets;
        }
    }

    internal static class SearchSymbol
    {
        public static AlphaVantageIntradayResponse Load(string keywords, string apiKey, CancellationToken token)
            => APIClient.SearchSymbol(keywords, apiKey, token);
    }

    internal static class ExchangeRate
    {
        public static AlphaVantageExchangeRateResponse Load(string apiKey, ForexPair pair, CancellationToken token)
            => APIClient.GetExchangeRate(apiKey, pair, token);
    }

    internal static class StockQoute
    {
        public static AlphaVantageQuoteResponse Load(string apiKey, string symbol, CancellationToken token)
            => APIClient.GetQuote(apiKey, symbol, token);
    }

    internal static class StockTimeSeries
    {
        public const string IntraInterface = APIClient.TsIntradayFunction;
        public const string DailyInterface = APIClient.TsDailyFunction;
        public const string WeeklyInterface = APIClient.TsWeeklyFunction;
        public const string MonthlyInterface = APIClient.TsMonthlyFunction;
        public const string Mins1 = APIClient.OneMinInterval;
        public const string Mins5 = APIClient.FiveMinInterval;
        public const string Mins15 = APIClient.FifteenMinInterval;
        public const string Mins30 = APIClient.ThirtyMinInterval;
        public const string Mins60 = APIClient.SixtyMinInterval;

        public static void Load(string apiKey, string function, string symbol, string interval, System.Action<string> onRow, CancellationToken token)
            => APIClient.GetHistory(apiKey, function, symbol, interval, onRow, token);

        public static void Load(string apiKey, string function, string symbol, System.Action<string> onRow, CancellationToken token)
            => APIClient.GetHistory(apiKey, function, symbol, onRow, token);
    }

    internal static class HistoricalForexData
    {
        public const string IntraInterface = APIClient.IntradayFunction;
        public const string DailyInterface = APIClient.DailyFunction;
        public const string WeeklyInterface = APIClient.WeeklyFunction;
        public const string MonthlyInterface = APIClient.MonthlyFunction;

        public static void Load(string apiKey, string function, ForexPair pair, string interval, System.Action<string> onRow, CancellationToken token)
            => APIClient.GetFX(apiKey, function, pair, interval, onRow, token);

        public static void Load(string apiKey, string function, ForexPair pair, System.Action<string> onRow, CancellationToken token)
            => APIClient.GetHistoryFX(apiKey, function, pair, onRow, token);
    }

    /// <summary>The crypto series (the vendor names them HistoricalOptionsData).</summary>
    internal static class HistoricalOptionsData
    {
        public const string DailyInterface = APIClient.CryptoDailyFunction;
        public const string WeeklyInterface = APIClient.CryptoWeeklyFunction;
        public const string MonthlyInterface = APIClient.CryptoMonthlyFunction;

        public static void Load(string apiKey, string function, ForexPair pair, System.Action<string> onRow, CancellationToken token)
            => APIClient.GetCrypto(apiKey, function, pair, onRow, token);
    }
}
