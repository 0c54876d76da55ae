// Written for 056 from its callers. The vendor's partial files come from several generations of the class and name
// one field or helper under several names; these members join each name to the one that holds it, and add the few
// helpers that exist in no file (written from what their callers expect).
// The futures ticker parser SearchSymbols calls is the part's SymbolInfo.
global using FuturesSymbolParser = TDAmeritradeVendor.SymbolInfo;
using System.Collections.Concurrent;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TDAmeritradeVendor.Properties;
using TDAmeritradeVendor.RestApi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WebSocket4Net;

namespace TDAmeritradeVendor
{
    public sealed partial class TDAmeritradeVendor
    {
        // --- one field, several names ---
        private string username => _accessToken;
        private string Host => _accessToken;
        private WebSocket _socket => _webSocket;
        private UserPrincipal _principal => _userPrincipal;
        private ConcurrentDictionary<long, ResponseWaiter<List<IHistoryItem>>> _histories => _respWaiters;
        private ConcurrentDictionary<string, AmeritradeInstrument> instruments => _symbolInfoProvider;
        private ConcurrentDictionary<string, AmeritradeInstrument> Instruments => _symbolInfoProvider;
        private ConcurrentDictionary<string, AmeritradeInstrument> _symbols => _symbolInfoProvider;
        private ConcurrentDictionary<string, Quote> quotes => _symbolProvider;
        private ConcurrentDictionary<string, Quote> _quotes => _symbolProvider;
        private ConcurrentDictionary<string, HashSet<string>> _services => _exchangeSymbols;
        private ConcurrentDictionary<string, double> openPositionsQuantityDictionary => _rowCounter;
        private string[] ExchangeContainment => _exchangeName;
        private HashSet<string> SessionKeys => _futureSessions;

        // StreamerMessages' handler keeps the content of the command's reply it waits for; Connect waits for the login reply.
        private ResponceContent _callResponce
        {
            get => _loginResponse;
            set => _loginResponse = value;
        }

        private readonly HashSet<string> skippedOrders = new();
        private readonly HashSet<string> unknownExchanges = new();

        // --- helpers under other names ---
        private static void FillSymbolInfo(MessageSymbolInfo messageSymbol, AmeritradeInstrument instrument) => fill(messageSymbol, instrument);
        private static void PrepareSymbolInfo(MessageSymbolInfo messageSymbol, AmeritradeInstrument instrument) => fill(messageSymbol, instrument);
        private static void PrepareSymbolInfo(MessageSymbolInfo messageSymbol, StrikeInfo strikeInfo, OptionChain optionChain) => fill(messageSymbol, strikeInfo, optionChain);
        private static IEnumerable<AdditionalInfoItem> ToAdditionalInfoItems(InitialBalances balances) => CreateInitialBalancesInfo(balances);
        private static IEnumerable<AdditionalInfoItem> ToAdditionalInfoItems(CurrentBalances balances, string group) => CreateBalanceInfoItems(balances, group);
        private static void fill(MessageOpenOrder message, AmeritradeOrder order, Orderlegcollection leg) => FillOrder(message, order, leg);
        private static string Convert(TimeInForce timeInForce) => GetDuration(timeInForce);
        private static string Convert(Side side, string assetType) => GetInstruction(side, assetType);
        private static string Convert(string assetType) => assetType;

        /// <summary>The order types PlaceOrder sends (market, limit, stop) and the durations GetDuration maps.</summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var tifs = new[] { TimeInForce.Day, TimeInForce.GTC, TimeInForce.IOC };
            return new List<OrderType> { new MarketOrderType(tifs), new LimitOrderType(tifs), new StopOrderType(tifs) };
        }

        private void AddUnknownExchange(string exchange) => RegisterUnknownExchange(exchange);

        /// <summary>An exchange outside the fixed list: logged once per exchange, its symbols skipped.</summary>
        private void RegisterUnknownExchange(string exchange)
        {
            lock (unknownExchanges)
            {
                if (unknownExchanges.Add(exchange ?? string.Empty))
                    Core.Instance.Loggers.Log($"{VendorName}: symbols of exchange '{exchange}' are skipped");
            }
        }

        /// <summary>Searches one filter text and adds the found instruments to the shared list.</summary>
        private void SearchInstruments(SearchSymbolsRequestParameters requestParameters, string filter, List<AmeritradeInstrument> found)
        {
            try
            {
                var result = AmeritradeRestClient.SearchInstruments(filter, "symbol-search", _accessToken, requestParameters.CancellationToken);
                if (result == null) return;
                lock (found) found.AddRange(result);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, nameof(SearchInstruments));
            }
        }

        /// <summary>Searches the filter as a futures root (with the futures prefix); returns the number found.</summary>
        private int SearchFutures(SearchSymbolsRequestParameters requestParameters, List<AmeritradeInstrument> found)
        {
            if (!requestParameters.SymbolTypes.Contains(SymbolType.Futures)) return 0;
            var before = found.Count;
            SearchInstruments(requestParameters, Resources.SEARCHFOCUS + requestParameters.FilterName, found);
            lock (found) return found.Count - before;
        }

        // --- streamer services and fields (the names the HistoryAndSubscriptions handlers read) ---
        // QuotesAndReports' OptionQuoteFields, OptionChainFields and QuoteDestination do the same for QuotesAndReports' generation: keyed by its
        // hidden service names, they give its hidden field keys and book destinations (markers), which neither HistoryAndSubscriptions'
        // handlers (plain keys "BID", "ASK"…) nor StreamerMessages' dispatch (plain service names) read; so these stay.
        private static string GetLevelsService(string assetType) => assetType == Constants.AssetTypeFuture ? LEVELONE_FUTURES_SERVICE : QUOTE_SERVICE;
        private static string[] GetLevelsFields(string assetType) => ["symbol", "BID", "ASK", "BID_SIZE", "ASK_SIZE"];
        private static string[] GetLastFields(string assetType) => ["OPEN_PRICE", "HIGH_PRICE", "LOW_PRICE", "CLOSE_PRICE"];
        private static Func<string, string> SortFields() => f => f == "symbol" ? string.Empty : f;
        // Last: time and sales, which StreamerMessages' handler hands to UpdateLast; Level2: the book, handed to UpdateDOM.
        private static string GetBooksService(string assetType) => assetType == Constants.AssetTypeFuture ? TIMESALE_FUTURES_SERVICE : TIMESALE_EQUITY_SERVICE;
        private static string GetQuotesService(AmeritradeInstrument instrument) =>
            instrument.exchange == "NASDAQ" ? NASDAQ_BOOK_SERVICE : instrument.assetType == Constants.AssetTypeFuture ? FUTURES_BOOK_SERVICE : LISTED_BOOK_SERVICE;

        /// <summary>One book level (price "0", size "1") as a level-2 quote whose id is its price.</summary>
        private static IEnumerable<Level2Quote> SelectDomQuotes(JToken level, string symbol, DateTime time, QuotePriceType priceType)
        {
            var price = level["0"]?.Value<double>() ?? double.NaN;
            var size = level["1"]?.Value<double>() ?? double.NaN;
            if (double.IsNaN(price)) yield break;
            yield return new Level2Quote(priceType, symbol, price.ToString(System.Globalization.CultureInfo.InvariantCulture), price, size, time);
        }

        private static HistoryItemBar ToHistoryItemBar(Candle c) => new()
        {
            TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(c.datetime).UtcDateTime.Ticks,
            Open = c.open, High = c.high, Low = c.low, Close = c.close, Volume = c.volume
        };

        private static HistoryItemBar ToHistoryItemBar(JToken c) => new()
        {
            TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(c["datetime"]?.Value<long>() ?? 0).UtcDateTime.Ticks,
            Open = c["open"]?.Value<double>() ?? double.NaN,
            High = c["high"]?.Value<double>() ?? double.NaN,
            Low = c["low"]?.Value<double>() ?? double.NaN,
            Close = c["close"]?.Value<double>() ?? double.NaN,
            Volume = c["volume"]?.Value<double>() ?? 0
        };

        // --- the background loops OnConnected starts (the streamer socket's error and close handlers are QuotesAndReports') ---

        /// <summary>Nothing is queued: the streamer socket's messages are handled as they arrive (WebSocket4Net_MessageReceived).</summary>
        private Task ProcessIncomingMessages(CancellationToken token) => Task.CompletedTask;

        /// <summary>Polls positions while connected (the account-activity stream brings order and fill changes).</summary>
        private Task ProcessSubscriptions(CancellationToken token) => Task.Run(() =>
        {
            try { PollPositions(token); } catch (OperationCanceledException) { } catch (AggregateException) { }
        }, token);

        /// <summary>Polls accounts while connected; a lost streamer socket marks the connection lost.</summary>
        private Task MonitorConnection(CancellationToken token) => Task.Run(() =>
        {
            try { PollAccounts(token); } catch (OperationCanceledException) { } catch (AggregateException) { }
        }, token);
    }

    /// <summary>The same REST client under the name the vendor's trading and options files call it by.</summary>
    internal static class Authorization
    {
        internal static OptionChain GetOptionChain(string symbol, string accessToken, DateTime? expirationDate = null)
            => AmeritradeRestClient.GetOptionChain(symbol, accessToken, expirationDate, 0, null, CancellationToken.None);

        internal static SecuritiesAccount[] GetAccounts(string token, string fields, CancellationToken cancellationToken)
            => AmeritradeRestClient.GetAccounts(token, fields, cancellationToken);

        internal static AmeritradeOrder[] GetOrders(string token, CancellationToken cancellationToken)
            => AmeritradeRestClient.GetOrders(token, cancellationToken);

        internal static void PlaceOrder(string accountId, AmeritradeOrder order, string token, CancellationToken cancellationToken)
            => AmeritradeRestClient.PlaceOrder(accountId, order, token, cancellationToken);

        internal static void PlaceOrder(string accountId, string orderId, AmeritradeOrder order, string token, CancellationToken cancellationToken)
            => AmeritradeRestClient.ReplaceOrder(accountId, orderId, order, token, cancellationToken);

        internal static void CancelOrder(string accountId, string orderId, string token, CancellationToken cancellationToken)
            => AmeritradeRestClient.CancelOrder(accountId, orderId, token, cancellationToken);

        private static readonly string[] MonthCodes = ["F", "G", "H", "J", "K", "M", "N", "Q", "U", "V", "X", "Z"];

        /// <summary>The twelve month-code tickers of a futures root for the year yearOffset years from now.</summary>
        internal static IEnumerable<string> GenerateMonthCodeFutureTicker(string root, string exchangeName, int yearOffset)
        {
            var year = (Core.Instance.TimeUtils.DateTimeUtcNow.Year + yearOffset) % 100;
            return MonthCodes.Select(m => $"{root}{m}{year:00}");
        }
    }

    internal static class FutureMonthCodeTicker
    {
        internal static FutureInformation GetFutureInformation(string ticker) => SymbolInfo.Parse(ticker);
    }

    internal static class FuturesExtensions
    {
        /// <summary>The one contract the text names.</summary>
        internal static string GetFuturesContract(this string exchange, string ticker) => ticker;

        /// <summary>The days of the date's month that fall on the day of week, in order.</summary>
        internal static IEnumerable<DateTime> GetDaysOfWeekForCurrMonth(this DateTime date, DayOfWeek dayOfWeek)
        {
            var first = new DateTime(date.Year, date.Month, 1);
            return Enumerable.Range(0, DateTime.DaysInMonth(date.Year, date.Month)).Select(d => first.AddDays(d)).Where(d => d.DayOfWeek == dayOfWeek);
        }
    }

    internal static class TDAmeritradeApi
    {
        internal static Transaction[] GetAccountTransactions(string accountId, DateTime from, DateTime to, string token, CancellationToken cancellationToken)
            => AmeritradeRestClient.GetTransactions(accountId, from, to, token, cancellationToken);
    }
}

namespace TDAmeritradeVendor.RestApi
{
    /// <summary>The REST client under the name the history file calls it by.</summary>
    internal static class RestApiClient
    {
        internal static CandleList GetChart(string symbol, string periodType, string frequencyType, int frequency, long startDate, long endDate, string token, CancellationToken cancellationToken)
            => AmeritradeRestClient.GetPriceHistory(symbol, periodType, frequencyType, frequency, startDate, endDate, token, cancellationToken);
    }
}
