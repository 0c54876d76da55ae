// Written for 056 from their use in TDAmeritradeVendor.StreamerMessages.cs (the streamer socket's message handler): the streamer's
// service and command names it switches on, the parsers it hands each entry to, and the server time shift it keeps.
// The names are the streamer's own, as the vendor's HistoryAndSubscriptions file sends them ("LEVELONE_QUOTES", "SUBS", "GET",
// "CHART_HISTORY_FUTURES"); account activity is the service Connect subscribes (a hidden string, a marker), and the
// reply StreamerMessages keeps is the login's (its command a hidden string too).
using Newtonsoft.Json.Linq;
using TDAmeritradeVendor.Properties;

namespace TDAmeritradeVendor
{
    public sealed partial class TDAmeritradeVendor
    {
        private const string QUOTE_COMMAND = a.metodsAndReqsNames.login;
        private const string SUBS_COMMAND = "SUBS";
        private const string GET_COMMAND = "GET";

        private const string QUOTE_SERVICE = "LEVELONE_QUOTES";
        private const string LEVELONE_FOREX_SERVICE = "LEVELONE_FOREX";
        private const string LEVELONE_FUTURES_SERVICE = "LEVELONE_FUTURES";
        private const string LEVELONE_FUTURES_OPTIONS_SERVICE = "LEVELONE_FUTURES_OPTIONS";
        private const string OPTION_SERVICE = "OPTION";
        private const string TIMESALE_EQUITY_SERVICE = "TIMESALE_EQUITY";
        private const string TIMESALE_FOREX_SERVICE = "TIMESALE_FOREX";
        private const string TIMESALE_FUTURES_SERVICE = "TIMESALE_FUTURES";
        private const string TIMESALE_OPTION_SERVICE = "TIMESALE_OPTIONS";
        private const string LISTED_BOOK_SERVICE = "LISTED_BOOK";
        private const string NASDAQ_BOOK_SERVICE = "NASDAQ_BOOK";
        private const string OPTIONS_BOOK_SERVICE = "OPTIONS_BOOK";
        private const string FUTURES_BOOK_SERVICE = "FUTURES_BOOK";
        private const string FOREX_BOOK_SERVICE = "FOREX_BOOK";
        private const string FUTURES_OPTIONS_BOOK_SERVICE = "FUTURES_OPTIONS_BOOK";
        private const string ACCT_ACTIVITY_SERVICE = Resources.CRCEV_;
        private const string CHART_HISTORY_FUTURES_SERVICE = "CHART_HISTORY_FUTURES";

        /// <summary>Local clock minus the server's, from the streamer's last heartbeat.</summary>
        private TimeSpan _serverTimeShift;

        private void ParseQuoteData(JToken item) => LEVELONE_QUOTES__SUBS(item);

        private void ParseForexQuoteData(JToken item) => UpdateQuote(item, LEVELONE_FOREX_SERVICE);

        private void ParseFuturesQuoteData(JToken item, string service)
        {
            if (service == LEVELONE_FUTURES_SERVICE)
                LEVELONE_FUTURES__SUBS(item);
            else
                UpdateQuote(item, service);
        }

        private void ParseOptionQuoteData(JToken item) => OptionQuote(item);

        private void ParseTimeSaleData(JToken item, string service) => UpdateLast(item, service);

        private void ParseBookData(JToken item, string service) => UpdateDOM(item, service);

        private void ParseContraInfo(JToken item) => ProcessAccountActivity(item);

        private void ParseChartHistorySnapshot(JToken item) => CHART_HISTORY_FUTURES__GET(item);
    }
}

namespace TDAmeritradeVendor.DataStreaming { }
namespace TDAmeritradeVendor.DataStreaming.StreamingMessages { }
