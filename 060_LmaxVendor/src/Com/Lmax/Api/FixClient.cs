/*
 * Runs one QuickFIX/n initiator session to a FIX 4.4 gateway, for either market data or order
 * entry, with demo or real hosts chosen in the constructor. Start builds the session settings,
 * starts the initiator and blocks until logon or a 30-second timeout. OnCreate returns the session
 * ID, and every send looks the session up by that ID. Market data requests are recorded in
 * _subscriptions so OnLogon can resend the active ones. Full-refresh snapshots come back through
 * FromApp as Level2OrderBookEvent objects raised on ReceiveMarketDataSnapshot. A trade capture
 * request blocks its caller while FromApp fills a TradeCaptureState, kept in _pending under the
 * request ID.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading;
using Com.Lmax.Api;
using Com.Lmax.Api.OrderBook;
using QuickFix;
using QuickFix.Fields;
using QuickFix.FIX44;
using QuickFix.Store;
using QuickFix.Transport;
using Core = TradingPlatform.BusinessLayer.Core;
using LoggingLevel = TradingPlatform.BusinessLayer.LoggingLevel;

namespace Com.Lmax.Api
{
    #region LMAXFixTrade
    /// <summary>
    /// One execution read from a trade capture report. RequestTradeCapture fills it, taking Side,
    /// OrderID, ClOrdID and Account from the report's first NoSides entry.
    /// </summary>
    public class LMAXFixTrade
    {
        public string ExecID;
        public string SecondaryExecID;
        /// <summary>
        /// Converted from the decimal quantity in the report.
        /// </summary>
        public double LastQty;
        public decimal LastPx;
        public string TradeDate;
        public DateTime TransactTime;
        /// <summary>
        /// 0 when the report's side is buy, 1 for any other side.
        /// </summary>
        public int Side;
        public string OrderID;
        public string ClOrdID;
        public string Account;
        public string SecurityID;
    }
    #endregion
}

namespace LMAXVendor
{
    #region LMAXFixTradeCapture
    /// <summary>
    /// Collects the reports for one pending trade capture request. FromApp appends to it and sets
    /// IsComplete, while RequestTradeCapture polls both.
    /// </summary>
    internal class TradeCaptureState
    {
        public List<QuickFix.Message> Messages = new List<QuickFix.Message>();
        /// <summary>
        /// Set by a report flagged LastRptRequested, by an ack with a non-zero status, or by an ack
        /// that reports zero trade reports.
        /// </summary>
        public bool IsComplete;
    }
    #endregion

    #region LMAXFixClient
    internal sealed class LMAXFixClient : IApplication, IDisposable
    {
        #region Константы
        // Демо-серверы LMAX FIX (settable, as LmaxClient's LMAX_DEMO_URL/LMAX_URL, to point the sessions at another gateway)
        internal static string MARKET_DEMO_HOST   = "fix-marketdata.london-demo.lmax.com";
        internal static string ORDER_DEMO_HOST    = "fix-order.london-demo.lmax.com";

        // Реальные серверы LMAX FIX
        internal static string MARKET_REAL_HOST   = "fix-md.lmaxtrader.com";
        internal static string ORDER_REAL_HOST    = "fix.lmaxtrader.com";

        // The gateways' port and TLS
        internal static int PORT = 443;
        /// <summary>
        /// Start reads PORT and SSL_ENABLE when it builds the settings. The constructor copies the
        /// hosts, so a host change only reaches clients constructed after it.
        /// </summary>
        internal static bool SSL_ENABLE = true;

        /// <summary>
        /// For market data the constructor puts DEMO_SENDER or REAL_SENDER in _sender, and for
        /// order entry DEMO_TARGET or REAL_TARGET. That value becomes the session's TargetCompID.
        /// </summary>
        private const string DEMO_SENDER    = "LMXBDM";
        private const string DEMO_TARGET    = "LMXBD";
        private const string REAL_SENDER    = "LMXBLM";
        private const string REAL_TARGET    = "LMXBL";

        // Таймаут ожидания логона при Start() — чтобы не зависнуть намертво
        private const int LogonTimeoutSec = 30;

        // How long a trade capture request waits for its next report
        private const int ReportTimeoutSec = 30;
        #endregion
        #region Поля

        /// <summary>
        /// _host and _sender are picked by type and mode. _target holds the username, which serves
        /// as both the SenderCompID and the logon username, and _pass holds the logon password.
        /// </summary>
        private readonly string _host;
        private readonly string _sender;
        private readonly string _target;
        private readonly string _pass;

        // FIX-сессия и инициатор
        private SessionSettings _settings;
        /// <summary>
        /// Created by Start, then stopped, disposed and set to null by Disconnect; null means no
        /// session is running.
        /// </summary>
        private SocketInitiator _initiator;
        /// <summary>
        /// Set by OnCreate and used by lookupSession for every send. It stays null until the
        /// initiator has created the session.
        /// </summary>
        private SessionID _sessionId;

        // Счётчик запросов истории — уникален для каждого TradeCaptureReportRequest
        private int _reqCounter;

        // Ожидающие ответа TradeCaptureReportRequest: TradeRequestID → состояние
        private readonly Dictionary<string, TradeCaptureState> _pending;

        // Подписки: mdReqId → needLevel2
        private readonly Dictionary<string, bool> _subscriptions;

        #endregion
        #region Event
        /// <summary>
        /// Raised from FromApp with a Level2OrderBookEvent for each full-refresh snapshot. Handlers
        /// run synchronously inside that FromApp call.
        /// </summary>
        public event Action<object> ReceiveMarketDataSnapshot;
        #endregion
        #region Свойства

        /// <summary>
        /// Decides both the constructor's host and comp ID choice and the [FIX-MD] or [FIX-OE]
        /// prefix on log lines.
        /// </summary>
        private readonly LmaxFixClientType FixClientType = LmaxFixClientType.Market;

        // Строковое описание клиента для логов
        private string ClientDescription => "[FIX" + (FixClientType == LmaxFixClientType.Market ? "-MD" : "-OE") + "] ";

        /// <summary>
        /// True only while an initiator exists and reports logon. Start waits on it, and
        /// RequestTradeCapture and Subscribe refuse to send without it.
        /// </summary>
        public bool IsLoggedOn => _initiator != null && _initiator.IsLoggedOn;

        #endregion


        /// <summary>
        /// Stores the credentials and picks host and comp ID from type and DemoMode; nothing
        /// connects until Start. For example, Market in demo mode gives MARKET_DEMO_HOST with
        /// DEMO_SENDER, and order entry in real mode gives ORDER_REAL_HOST with REAL_TARGET.
        /// </summary>
        public LMAXFixClient(LmaxFixClientType type, string username, string password, bool DemoMode)
        {
            _subscriptions = new Dictionary<string, bool>();
            _pending = new Dictionary<string, TradeCaptureState>();
            // Request IDs start here, so the first trade capture request goes out as 100000TC.
            _reqCounter = 100000;
            FixClientType = type;
            _pass = password;
            _target = username;

            if (DemoMode)
            {
                if (type == LmaxFixClientType.Market)
                {
                    _host = MARKET_DEMO_HOST;
                    _sender = DEMO_SENDER;
                }
                else
                {
                    _host = ORDER_DEMO_HOST;
                    _sender = DEMO_TARGET;
                }
            }
            else
            {
                if (type == LmaxFixClientType.Market)
                {
                    _host = MARKET_REAL_HOST;
                    _sender = REAL_SENDER;
                }
                else
                {
                    _host = ORDER_REAL_HOST;
                    _sender = REAL_TARGET;
                }
            }
        }

        /// <summary>
        /// Builds settings for exactly one session: the parameter becomes SenderCompID and _sender
        /// becomes TargetCompID. The SessionID they are stored under is assembled from the same
        /// dictionary, so it matches the session the initiator creates.
        /// </summary>
        private void CreateSessionSettings(string password)
        {
            _settings = new SessionSettings();
            SettingsDictionary dict = new SettingsDictionary();

            // Параметры сессии
            dict.SetString(SessionSettings.CONNECTION_TYPE, "initiator");
            dict.SetString(SessionSettings.SENDERCOMPID, password);
            // After a drop the initiator tries to reconnect every second. HEARTBTINT below sets
            // the heartbeat to 5 seconds.
            dict.SetDouble(SessionSettings.RECONNECT_INTERVAL, 1);

            // Параметры соединения
            dict.SetString(SessionSettings.SOCKET_CONNECT_HOST, _host);
            dict.SetDouble(SessionSettings.SOCKET_CONNECT_PORT, PORT);
            dict.SetBool(SessionSettings.SSL_ENABLE, SSL_ENABLE);
            dict.SetString(SessionSettings.TARGETCOMPID, _sender);

            // Параметры сессии
            // The FIX 4.4 dictionary beside the assembly: without one QuickFIX/n reads no repeating group, and the trade
            // capture reports carry their side, order and account in one (NoSides).
            dict.SetBool(SessionSettings.USE_DATA_DICTIONARY, true);
            dict.SetString(SessionSettings.DATA_DICTIONARY, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "FIX44.xml"));
            // Sequence numbers restart on each logon.
            dict.SetBool(SessionSettings.RESET_ON_LOGON, true);
            dict.SetBool(SessionSettings.PERSIST_MESSAGES, true);
            dict.SetBool(SessionSettings.REFRESH_ON_LOGON, true);
            // From here through VALIDATE_USER_DEFINED_FIELDS, comp ID checks, sequence number
            // checks and incoming message validation are switched off.
            dict.SetBool("CheckCompID", false);
            dict.SetBool(SessionSettings.CHECK_LATENCY, true);
            dict.SetBool("EnforceCompID", false);
            dict.SetBool("ValidateSequenceNumbers", false);
            dict.SetBool("ValidateIncomingMessage", false);
            dict.SetBool(SessionSettings.ALLOW_UNKNOWN_MSG_FIELDS, false);
            dict.SetBool(SessionSettings.VALIDATE_FIELDS_HAVE_VALUES, false);
            dict.SetBool(SessionSettings.VALIDATE_USER_DEFINED_FIELDS, false);

            // Heartbeat
            dict.SetLong(SessionSettings.HEARTBTINT, 5);
            dict.SetBool(SessionSettings.SEND_REDUNDANT_RESENDREQUESTS, false);

            // Логгирование
            // The schedule: a whole day in TIME_ZONE below (QuickFIX/n wants its start and end, and refuses UseLocalTime
            // beside a TimeZone).
            dict.SetString(SessionSettings.START_TIME, "00:00:00");
            dict.SetString(SessionSettings.END_TIME, "00:00:00");
            dict.SetString("SendLogonUsingUTCFormat", "N");
            dict.SetString(SessionSettings.TIME_ZONE, "CST6CDT");
            dict.SetBool(SessionSettings.RESET_ON_DISCONNECT, false);
            dict.SetString(SessionSettings.BEGINSTRING, Values.BeginString_FIX44);

            // Таймзона
            dict.SetString("TimestampPrecision", "Seconds"); // QuickFIX/n 1.14 names MillisecondsInTimeStamp=N so

            // The certificate file is expected beside the assembly, like FIX44.xml, and
            // certificate validation is on.
            string pathCert = System.IO.Path.Combine(
      System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location),
      "lmax.crt");
            dict.SetString(SessionSettings.SSL_CERTIFICATE, pathCert);
            dict.SetBool(SessionSettings.SSL_VALIDATE_CERTIFICATES, true);

            SessionID sessionId = new SessionID(
                dict.GetString(SessionSettings.BEGINSTRING),
                dict.GetString(SessionSettings.SENDERCOMPID),
                dict.Has(SessionSettings.SENDERSUBID) ? dict.GetString(SessionSettings.SENDERSUBID) : string.Empty,
                dict.Has(SessionSettings.SENDERLOCID) ? dict.GetString(SessionSettings.SENDERLOCID) : string.Empty,
                dict.GetString(SessionSettings.TARGETCOMPID),
                dict.Has(SessionSettings.TARGETSUBID) ? dict.GetString(SessionSettings.TARGETSUBID) : string.Empty,
                dict.Has(SessionSettings.TARGETLOCID) ? dict.GetString(SessionSettings.TARGETLOCID) : string.Empty,
                dict.Has(SessionSettings.SESSION_QUALIFIER) ? dict.GetString(SessionSettings.SESSION_QUALIFIER) : string.Empty
            );
            _settings.Set(sessionId, dict);

        }
        /// <summary>
        /// Returns false at once when the username, password or host is empty. It also returns
        /// false, after calling Disconnect, when no logon arrives within LogonTimeoutSec, and
        /// returns true as soon as IsLoggedOn. The caller is blocked while it polls every 100 ms.
        /// </summary>
        public bool Start()
        {
            if (string.IsNullOrEmpty(_target) || string.IsNullOrEmpty(_pass) || string.IsNullOrEmpty(_host))
                return false;

            CreateSessionSettings(_target);

            // Sequence state and sent messages are held only in memory for this initiator.
            MemoryStoreFactory storeFactory = new MemoryStoreFactory();

            _initiator = new SocketInitiator(
                this,
                storeFactory,
                _settings,
                (QuickFix.Logger.ILogFactory)null,
                new MessageFactory());

            _initiator.Start();

            // Ждём логона с таймаутом — иначе зависнет на недоступном сервере
            DateTime deadline = DateTime.Now;
            // deadline holds the moment the wait began. Polls keep going until more than 30
            // seconds have passed since then, so a check at 30.1 s disconnects and returns false.
            while (!IsLoggedOn)
            {
                try
                {
                    System.Threading.Thread.Sleep(100);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
                }
                if (!IsLoggedOn)
                {
                    if ((DateTime.Now - deadline).TotalSeconds > LogonTimeoutSec)
                    {
                        Disconnect();
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Stops and disposes the initiator only when one is running. It always clears
        /// _subscriptions, so a later Start has nothing for OnLogon to resend.
        /// </summary>
        public void Disconnect()
        {
            if (_initiator != null && !_initiator.IsStopped)
            {
                //принуждает метод выйти из блокирующего ожидания
                try
                {
                    // Sets the initiator's non-public m_stop field through reflection before Stop.
                    // Any failure here, such as the field not existing, is ignored and Stop still
                    // runs.
                    _initiator.GetType().GetField("m_stop", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                    .SetValue(_initiator, true);
                }
                catch { }

                _initiator.Stop();
                _initiator.Dispose();
                _initiator = null;
            }
            //Очистка всех подписок при дисконнекте
            Unsubscribe();
        }
        /// <summary>
        /// Disconnects while an initiator exists; exceptions are swallowed so disposal never throws.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if (_initiator != null)
                    Disconnect();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Finds the session registered under the ID from OnCreate. RequestTradeCapture and
        /// Subscribe send nothing when this yields null.
        /// </summary>
        private QuickFix.Session lookupSession()
        {
            return QuickFix.Session.LookupSession(_sessionId);
        }


        private void OnMarket(object args)
        {
            if (ReceiveMarketDataSnapshot != null)
                ReceiveMarketDataSnapshot(args);
        }
        /// <summary>
        /// Only forgets the recorded subscriptions; nothing is sent to the server.
        /// </summary>
        private void Unsubscribe()
        {
            _subscriptions.Clear();
        }

        //Запрашиваем историю исполнения заявок, чтобы потом восстановить данные о том ,как наша программа исполняла ордера.
        public List<LMAXFixTrade> RequestTradeCapture(DateTime from, DateTime to)
        {
            // Without logon the result is an empty list. A missing session or any failure below
            // returns null instead, so callers see two different empty outcomes.
            if (!IsLoggedOn)
            {
                Core.Instance.Loggers.Log(ClientDescription + "ERROR: Нет логона", LoggingLevel.Error);
                return new List<LMAXFixTrade>();
            }

            string reqId = null;
            try
            {
                QuickFix.Session s = lookupSession();
                if (s != null)
                {
                    // With _reqCounter at 100000 the ID is 100000TC. The counter advances only
                    // after Send returns.
                    reqId = _reqCounter + "TC";

                    // Создание сообщения TradeCaptureReportRequest

                    TradeCaptureReportRequest request = new TradeCaptureReportRequest(
                     new TradeRequestID(reqId),
      new TradeRequestType(TradeRequestType.MATCHED_TRADES_MATCHING_CRITERIA_PROVIDED_ON_REQUEST));

                    request.SetField(new CharField(Tags.SubscriptionRequestType, '0')); // Snapshot

                    // Two NoDates entries, from then to, bound the requested period by
                    // TransactTime.
                    TradeCaptureReportRequest.NoDatesGroup dateFrom = new TradeCaptureReportRequest.NoDatesGroup();
                    dateFrom.SetField(new TransactTime(from));
                    request.AddGroup(dateFrom);

                    TradeCaptureReportRequest.NoDatesGroup dateTo = new TradeCaptureReportRequest.NoDatesGroup();
                    dateTo.SetField(new TransactTime(to));
                    request.AddGroup(dateTo);

                    //Подготавливаем состояние для сбора ответа
                    TradeCaptureState tradeCaptureState = new TradeCaptureState();
                    // Registered before Send because FromApp drops any report or ack whose request
                    // ID is not already pending.
                    _pending[reqId] = tradeCaptureState;

                    s.Send(request);
                    _reqCounter++;

                    // The wait ends when the session drops or when no report has come for
                    // ReportTimeoutSec, so a server that never sends a last report or an ending
                    // ack does not hold the caller forever.
                    int received = 0;
                    // Each new report restarts the 30-second window. With reports at 0 s and 20 s,
                    // the wait gives up at about 50 s if nothing more comes, or ends earlier if
                    // the session drops.
                    DateTime lastReport = DateTime.Now;
                    while (!tradeCaptureState.IsComplete && IsLoggedOn)
                    {
                        if (tradeCaptureState.Messages.Count != received)
                        {
                            received = tradeCaptureState.Messages.Count;
                            lastReport = DateTime.Now;
                        }
                        else if ((DateTime.Now - lastReport).TotalSeconds > ReportTimeoutSec)
                            break;
                        Thread.Sleep(50);
                    }
                    // The throw lands in the catch below, which logs it, removes the pending entry
                    // and returns null.
                    if (!tradeCaptureState.IsComplete)
                        throw new InvalidOperationException("Session lost or no report before the trade capture request completed");

                    List<LMAXFixTrade> result = new List<LMAXFixTrade>();
                    // Each report must carry every field read here and a first NoSides entry. If
                    // any report lacks one, the read throws and the whole request returns null.
                    for (int i = 0; i < tradeCaptureState.Messages.Count; i++)
                    {
                        QuickFix.Message m = tradeCaptureState.Messages[i];
                        LMAXFixTrade trade = new LMAXFixTrade()
                        {
                            ExecID = m.GetString(Tags.ExecID),
                            SecondaryExecID = m.GetString(Tags.SecondaryExecID),
                            LastQty = (double)m.GetDecimal(Tags.LastQty),
                            LastPx = m.GetDecimal(Tags.LastPx),
                            TradeDate = m.GetString(Tags.TradeDate),
                            TransactTime = m.GetDateTime(Tags.TransactTime),
                            SecurityID = m.GetString(Tags.SecurityID),
                            Side = m.GetGroup(1, Tags.NoSides).GetChar(Tags.Side) == QuickFix.Fields.Side.BUY ? 0 : 1,
                            OrderID = m.GetGroup(1, Tags.NoSides).GetString(Tags.OrderID),
                            ClOrdID = m.GetGroup(1, Tags.NoSides).GetString(Tags.ClOrdID),
                            Account = m.GetGroup(1, Tags.NoSides).GetString(Tags.Account)
                        };

                        result.Add(trade);
                    }
                    //Удаляем после обработки
                    _pending.Remove(reqId);
                    return result;
                }
                return null;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
                if (reqId != null)
                    _pending.Remove(reqId);
            }
            return null;
        }

        /// <summary>
        /// The wish is recorded first, even without logon, so a true entry is resent by
        /// OnLogonResubscribe at the next logon. false sends an unsubscribe for the same MDReqID.
        /// Exceptions while building or sending are swallowed.
        /// </summary>
        public void Subscribe(string subscriptionMessageId, bool doSubscribe)
        {
            _subscriptions[subscriptionMessageId] = doSubscribe;

            if (!IsLoggedOn)
            {
                Core.Instance.Loggers.Log(ClientDescription + "MarketData ERROR: Нет логона", LoggingLevel.Error);
                return;
            }

            try
            {
                QuickFix.Session s = lookupSession();
                if (s != null)
                {
                    // For example, ID 4001 becomes MDReqID 4001MD and is also the SecurityID of
                    // the only NoRelatedSym entry. Depth 0 requests the full book.
                    MarketDataRequest request = new MarketDataRequest(
                        new MDReqID(subscriptionMessageId + "MD"),
                        new SubscriptionRequestType(doSubscribe ? SubscriptionRequestType.SNAPSHOT_PLUS_UPDATES : SubscriptionRequestType.DISABLE_PREVIOUS_SNAPSHOT_PLUS_UPDATE_REQUEST),
                        new QuickFix.Fields.MarketDepth(0));  // Полный стакан (qualified: 007 has a namespace MarketDepth)

                    request.SetField(new MDUpdateType(MDUpdateType.FULL_REFRESH));

                    // Both bid and offer entries are requested; FromApp splits the snapshot into
                    // these two sides.
                    MarketDataRequest.NoMDEntryTypesGroup typeBid = new MarketDataRequest.NoMDEntryTypesGroup();
                    typeBid.SetField(new MDEntryType(MDEntryType.BID));
                    request.AddGroup(typeBid);

                    MarketDataRequest.NoMDEntryTypesGroup typeOffer = new MarketDataRequest.NoMDEntryTypesGroup();
                    typeOffer.SetField(new MDEntryType(MDEntryType.OFFER));
                    request.AddGroup(typeOffer);

                    MarketDataRequest.NoRelatedSymGroup symbolGroup = new MarketDataRequest.NoRelatedSymGroup();
                    symbolGroup.SetField(new SecurityID(subscriptionMessageId));
                    symbolGroup.SetField(new SecurityIDSource(SecurityIDSource.EXCHANGE_SYMBOL));
                    request.AddGroup(symbolGroup);

                    s.Send(request);
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Keeps only entries still set to true, clears the map, and calls Subscribe for each,
        /// which records it again. Entries set to false are dropped for good.
        /// </summary>
        private void OnLogonResubscribe()
        {
            if (_subscriptions.Count > 0)
            {
                // Копия, чтобы не менять словарь во время перебора
                Dictionary<string, bool> snapshot = new Dictionary<string, bool>();

                foreach (KeyValuePair<string, bool> kvp in _subscriptions)
                {
                    if (kvp.Value)
                        snapshot[kvp.Key] = kvp.Value;
                }

                _subscriptions.Clear();

                foreach (KeyValuePair<string, bool> sub in snapshot)
                    Subscribe(sub.Key, sub.Value);

                // The logged count is the number of subscriptions just resent.
                Core.Instance.Loggers.Log($"{ClientDescription}Удалены все предыдущие подписки по количеству {snapshot.Count}", LoggingLevel.System);
            }
        }
        #region IApplication callbacks
        /// <summary>
        /// Only Reject produces output, logged with its Text when present. Logon, logout,
        /// heartbeat, test request and every other admin type are ignored.
        /// </summary>
        public void FromAdmin(QuickFix.Message message, SessionID sessionID) // Получение admin-сообщения
        {
            string msgType = message.Header.GetString(Tags.MsgType);

            switch (msgType)
            {
                case MsgType.LOGON:
                case MsgType.LOGOUT:
                case MsgType.HEARTBEAT:
                case MsgType.TEST_REQUEST:
                    break;

                case MsgType.REJECT:
                    if (message.IsSetField(Tags.Text))
                    {
                        string txt = message.GetString(Tags.Text);
                        Core.Instance.Loggers.Log(ClientDescription + "ERROR: Reject от сервера: " + txt, LoggingLevel.Verbose);
                    }
                    else
                    {
                        Core.Instance.Loggers.Log(ClientDescription + "ERROR: Reject от сервера", LoggingLevel.Verbose);
                    }
                    break;
            }
        }

        /// <summary>
        /// Handles trade capture reports and acks for pending requests, application-level Reject,
        /// and full-refresh market data snapshots. Other message types are ignored.
        /// </summary>
        public void FromApp(QuickFix.Message message, SessionID sessionID) // Получение app-сообщения
        {
            string msgType = message.Header.GetString(Tags.MsgType);

            switch (msgType)
            {
                case MsgType.TRADE_CAPTURE_REPORT:
                    {
                        // Reports whose TradeRequestID is not pending, because the request already
                        // finished or failed or was never sent here, are dropped.
                        string reqId = message.GetString(Tags.TradeRequestID);

                        if (!_pending.TryGetValue(reqId, out TradeCaptureState state))
                            break;

                        state.Messages.Add(message);

                        // The report flagged as the last one ends the wait in RequestTradeCapture.
                        if (message.GetBoolean(Tags.LastRptRequested))
                            state.IsComplete = true;

                        break;
                    }
                case MsgType.TRADE_CAPTURE_REPORT_REQUEST_ACK:
                    {
                        string reqId = message.GetString(Tags.TradeRequestID);

                        if (!_pending.TryGetValue(reqId, out TradeCaptureState state))
                            break;

                        // Ошибка ответа по статусу
                        if (message.GetInt(Tags.TradeRequestStatus) != 0)
                        {
                            // A non-zero status ends the wait at once. RequestTradeCapture then
                            // returns whatever reports arrived, possibly none.
                            state.IsComplete = true;

                            if (message.IsSetField(Tags.Text))
                            {
                                string txt = message.GetString(Tags.Text);
                                Core.Instance.Loggers.Log(ClientDescription + " ERROR: Trade Capture Report от сервера: " + txt, LoggingLevel.Verbose);
                            }
                            else
                            {
                                Core.Instance.Loggers.Log(ClientDescription + " ERROR: Trade Capture Report от сервера", LoggingLevel.Verbose);
                            }
                        }

                        // TotNumTradeReports == 0 → отчётов не будет, запрос завершён
                        int total = -1;
                        // total stays -1 when TotNumTradeReports is absent, so only an explicit 0
                        // ends the request here. A positive count leaves completion to the last
                        // report.
                        if (message.IsSetField(Tags.TotNumTradeReports))
                        {
                            total = message.GetInt(Tags.TotNumTradeReports);
                        }
                        if (total == 0)
                            state.IsComplete = true;

                        break;
                    }
                case MsgType.REJECT:
                    Core.Instance.Loggers.Log("Получено сообщение Reject", LoggingLevel.System);
                    break;
                case MsgType.MARKET_DATA_SNAPSHOT_FULL_REFRESH:
                    {
                        // SecurityID is read as an integer and becomes the event's instrument ID.
                        long ID = message.GetInt(Tags.SecurityID);

                        // Starts as the platform's current UTC time and is rewritten entry by
                        // entry. The value left after the last entry becomes the event's
                        // timestamp.
                        DateTime timeUtc = Core.Instance.TimeUtils.DateTimeUtcNow;

                        List<PricePoint> ask = new List<PricePoint>();
                        List<PricePoint> bid = new List<PricePoint>();
                        for (int i = 1; i <= message.GetInt(Tags.NoMDEntries); i++)
                        {
                            Group noMDEntries = message.GetGroup(i, Tags.NoMDEntries);
                            // Any entry type other than bid goes to the ask side.
                            int type = noMDEntries.GetChar(Tags.MDEntryType) == MDEntryType.BID ? 0 : 1;

                            decimal price = noMDEntries.GetDecimal(Tags.MDEntryPx);
                            decimal size = noMDEntries.GetDecimal(Tags.MDEntrySize);

                            // An entry date replaces the time with midnight of that date. With no
                            // date but a time, the current value is cut to its date. With neither,
                            // the previous entry's value stays.
                            if (noMDEntries.IsSetField(Tags.MDEntryDate))
                                timeUtc = noMDEntries.GetDateOnly(Tags.MDEntryDate);
                            else if (noMDEntries.IsSetField(Tags.MDEntryTime))
                                timeUtc = timeUtc.Date;
                            PricePoint point;
                            // For example, MDEntryTime 14:05:30.250 with no date turns midnight of
                            // the kept date into 14:05:30.250 on that date.
                            if (noMDEntries.IsSetField(Tags.MDEntryTime))
                            {
                                DateTime timeOfDay = noMDEntries.GetTimeOnly(Tags.MDEntryTime);
                                timeUtc = timeUtc.AddHours(timeOfDay.Hour);
                                timeUtc = timeUtc.AddMinutes(timeOfDay.Minute);
                                timeUtc = timeUtc.AddSeconds(timeOfDay.Second);
                                timeUtc = timeUtc.AddMilliseconds(timeOfDay.Millisecond);
                            }
                            point = new PricePoint(size, price);
                            if (type == 0) bid.Add(point);
                            else ask.Add(point);
                        }
                        // Only the instrument, the bid and ask lists and the timestamp in ticks
                        // are filled; every has-flag is false and its value 0.
                        OnMarket(new Level2OrderBookEvent(ID, false, false, 0, 0, bid, ask, false, 0, 0, false, 0, false, 0, false, 0, timeUtc.Ticks));
                        break;
                    }
            }
        }

        /// <summary>
        /// The initiator calls this when it creates the session; the stored ID is what
        /// lookupSession uses.
        /// </summary>
        public void OnCreate(SessionID sessionID) // Создание сессии
        {
            _sessionId = sessionID;
        }

        /// <summary>
        /// Every logon, including the automatic reconnects, resends the active market data
        /// subscriptions.
        /// </summary>
        public void OnLogon(SessionID sessionID) // Логон
        {
            Core.Instance.Loggers.Log($"{ClientDescription}Логон выполнен успешно. Переподписка", LoggingLevel.System);
            OnLogonResubscribe();
        }

        public void OnLogout(SessionID sessionID) // Логаут
        {
            Core.Instance.Loggers.Log($"{ClientDescription}Логаут выполнен успешно", LoggingLevel.System);
        }

        public void ToAdmin(QuickFix.Message message, SessionID sessionID) // Отправка admin-сообщения
        {
            string msgType = message.Header.GetString(Tags.MsgType);

            if (msgType == MsgType.LOGON)
            {
                // Adds the username and password to each outgoing Logon; other admin messages pass
                // unchanged.
                message.SetField(new StringField(553, _target));
                message.SetField(new StringField(554, _pass));
            }
        }

        public void ToApp(QuickFix.Message message, SessionID sessionId) // Отправка app-сообщения
        {
        }
        #endregion
    }
    #endregion
}
