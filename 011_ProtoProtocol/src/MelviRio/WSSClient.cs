/*
 * Keeps one WebSocket link to a trading server: it sends protobuf-serialized ClientRequestMsg
 * objects and turns each incoming ServerResponseMsg into either the answer to a pending request or
 * an event for subscribers. Each request method builds a message and calls SendRequest. Under one
 * lock, SendRequest clears the chosen waiter's isFinish flag, sends the bytes and blocks until the
 * receive handler stores that waiter's Response and sets isFinish, or until the wait ends. Connect
 * must run first: it opens the socket, polls until it is open, logs in and then starts a
 * ten-second ping timer whose pings go through the same locked send path. Data the server pushes
 * outside a pending request, such as later balances and daily P&L and every order, bracket, trade,
 * fill and position report, is raised through the events.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Authentication;
using System.Threading;
using System.Threading.Tasks;
using ProtoBuf;
using ProtoProtocol;
using SuperSocket.ClientEngine;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WebSocket4Net;

namespace MelviRio
{
    /// <summary>
    /// NORDETIA WebSocket 클라이언트
    /// </summary>
    internal class WSSClient : IWSSClient
    {
        #region Fields
        readonly Config _config;
        readonly bool _isLogActivated;

        /// <summary>
        /// Last error text, written by the socket error handler and by a remote log-off, and handed
        /// back by Connect.
        /// </summary>
        string _error;

        /// <summary>
        /// Created by Connect; IsConnected and SendRequest dereference it, so they need Connect to
        /// have run.
        /// </summary>
        WebSocket _wss;

        /// <summary>
        /// Taken by SendRequest for the whole send-and-wait, so one request is in flight at a time;
        /// waiters are mostly completed by flag rather than by id, so overlapping requests on one
        /// waiter would overwrite each other.
        /// </summary>
        readonly object _syncRoot;

        /// <summary>
        /// Set when the server sends LoggedOff; nothing in this class clears it, and it makes
        /// IsConnected false even while the socket stays open.
        /// </summary>
        bool _isLoggedOff;

        /// <summary>
        /// Created stopped; Connect starts it after a successful login and Disconnect stops and
        /// disposes it.
        /// </summary>
        readonly System.Threading.Timer _pingTimer;

        /// <summary>
        /// Times one ping from before SendRequest to after it returns, which includes any time
        /// spent waiting for the lock.
        /// </summary>
        readonly Stopwatch _pingTimeStopwatch;

        //Название коннекции, можно использовать для LogInfo
        readonly string _connectionName;

        /// <summary>
        /// One waiter per kind of server answer; Wss_OnDataReceived stores Response and sets
        /// isFinish on the matching one, and SendRequest or a Get method waits on it.
        /// </summary>
        private readonly ResponseWaiter<LoginResponseMsg> _loginRespWaiter;
        private readonly ResponseWaiter<PongMsg> _pongWaiter;
        private readonly ResponseWaiter<IList<AccountHeaderMsg>> _accountListsWaiter;
        private readonly ResponseWaiter<IList<BalanceMsg>> _balancesRespWaiter;
        private readonly ResponseWaiter<ContractRespMsg> _contractRespWaiter;
        /// <summary>
        /// Shared by order insert, modify, cancel and order/bracket loading; it also carries the
        /// SeqClientId that VerifyResponse checks order and bracket reports against.
        /// </summary>
        private readonly ProviderListener _providerListener;
        private readonly ResponseWaiter<CancelFlatRespMsg> _cancelFlatWaiter;
        private readonly ResponseWaiter<OcoGroupReportMsg> _ocoReportWaiter;
        private readonly ResponseWaiter<IList<DailyPlRespMsg>> _dailyPlWaiter;
        private readonly ResponseWaiter<IList<PositionInfoMsg>> _positionInfoWaiter;
        #endregion

        #region WSS Events

        /// <summary>
        /// Raised on the socket's receive thread from Wss_OnDataReceived, so handlers run before
        /// the next frame is processed.
        /// </summary>
        public event BalanceAddedHandler? BalanceAdded;
        public event OrderAddedHandler? OrderAdded;
        public event TradeReportAddedHandler? TradeReportAdded;
        public event FillTradeReportAddedHandler? FillTradeReportAdded;
        public event PositionChangedHandler? PositionChanged;
        public event DailyPlAddedHandler? DailyPlAdded;

        #endregion
        
        public bool IsConnected
        {
            get
            {
                // A server log-off outranks the socket state.
                if (_isLoggedOff)
                    return false;
                // Reads _wss, so calling this before Connect dereferences null.
                return _wss.State == WebSocketState.Open;
            }
        }

        /// <summary>
        /// Set only by a ping whose SendRequest did not throw, including one that timed out.
        /// </summary>
        public TimeSpan PingTime { get; private set; }

        /// <summary>
        /// Updated only by a request sent with waitForResponse true whose waiter completed; pings
        /// pass false and leave it alone.
        /// </summary>
        public TimeSpan RoundTripTime { get; private set; }

        public string ConnectionName => _connectionName;

        public WSSClient(Config config, string connectionName, bool logging)
        {
            _config = config;
            _isLogActivated = logging;

            _connectionName = connectionName;

            _syncRoot = new object();

            // Both periods are Timeout.Infinite, so the callback never fires until Connect calls
            // Change.
            _pingTimer = new System.Threading.Timer(PingWService, null, Timeout.Infinite, Timeout.Infinite);
            _pingTimeStopwatch = new Stopwatch();

            // Each waiter gets a different number; the info requests below copy a waiter's
            // RequestId into InfoReqMsg, and the position reply is picked out by comparing its
            // RequestId with the position waiter's.
            _loginRespWaiter = new ResponseWaiter<LoginResponseMsg>(0L);
            _accountListsWaiter = new ResponseWaiter<IList<AccountHeaderMsg>>(10L);
            _balancesRespWaiter = new ResponseWaiter<IList<BalanceMsg>>(30L);
            _contractRespWaiter = new ResponseWaiter<ContractRespMsg>(40L);
            _pongWaiter = new ResponseWaiter<PongMsg>(50L);
            _providerListener = new ProviderListener(60L);
            _cancelFlatWaiter = new ResponseWaiter<CancelFlatRespMsg>(70L);
            _ocoReportWaiter = new ResponseWaiter<OcoGroupReportMsg>(80L);
            _dailyPlWaiter = new ResponseWaiter<IList<DailyPlRespMsg>>(90L);
            _positionInfoWaiter = new ResponseWaiter<IList<PositionInfoMsg>>(100L);
        }

        /// <summary>
        /// Подключение к серверу
        /// </summary>
        /// <param name = "cancellationToken">Токен отмены подключения</param>
        /// <param name = "error">Описание ошибки при неуспешной попытке подключения</param>
        /// <returns>true - если подключение было успешным</returns>
        internal bool Connect(CancellationToken cancellationToken, out string error)
        {
            // Each call makes a new socket limited to TLS 1.2 or 1.3, with no subprotocol,
            // cookies, extra headers or proxy.
            _wss = new WebSocket(
                _config.Wss,
                string.Empty, //subProtocol
                null, //cookies
                null, //customHeaderItems
                string.Empty, //userAgent
                string.Empty, //origin
                WebSocketVersion.None,
                null, // httpConnectProxy
                SslProtocols.Tls12 | SslProtocols.Tls13);
            // Handlers are attached before Open so an early frame or error is not missed.
            _wss.DataReceived += Wss_OnDataReceived;
            _wss.Closed += Wss_OnClosed;
            _wss.Error += Wss_OnError;
            _wss.Open();

            // Polls every 300 ms for at most 60 seconds or until the caller cancels; for example a
            // socket that opens after one second ends the loop after about four polls.
            using var timeoutCts = new CancellationTokenSource(TimeSpan.FromSeconds(60));
            using var linkedCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutCts.Token);
            while (!linkedCts.IsCancellationRequested && !IsConnected)
            {
                Task.Delay(300).Wait();
            }

            // Copied before the check so a socket error caught by Wss_OnError is returned when the
            // socket never opened; Login overwrites it otherwise.
            error = _error;
            if (!IsConnected)
                return false;

            // The login outcome, not only the socket state, decides the result.
            var isLogin = Login(_config.Token, cancellationToken, out error);
            // The first ping fires at once and then every 10 seconds.
            if (isLogin)
                _pingTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(10));
            return isLogin;
        }

        /// <summary>
        /// Отключение от сервера
        /// </summary>
        internal void Disconnect()
        {
            if (_pingTimer != null)
            {
                // -1 equals Timeout.Infinite: stops further callbacks before disposal.
                _pingTimer.Change(-1, -1);
                _pingTimer.Dispose();
            }

            // Still null when Connect was never called.
            if (_wss != null)
            {
                _wss.DataReceived -= Wss_OnDataReceived;
                _wss.Closed -= Wss_OnClosed;
                _wss.Error -= Wss_OnError;
                // Handlers are detached first so a late close or error during shutdown does not
                // reach this instance. Close, not CloseAsync: the library completes CloseAsync's task
                // from each close path, and two at once (the server's close frame and the socket's end)
                // set it twice, an unhandled exception that ends the process.
                _wss.Close();
            }
        }

        /// <summary>
        /// Авторизация
        /// </summary>
        /// <param name = "token">Токен подключения</param>
        /// <param name = "error">Описание ошибки при неуспешной попытке авторизации</param>
        /// <returns>true - если авторизация была успешной</returns>
        internal bool Login(string token, CancellationToken cancellationToken, out string error)
        {
            // The bool from SendRequest is not used; the result comes from the stored reply's
            // Success, so it is false when no LoginResponseMsg is held, and Reason becomes the
            // error text.
            var isLogin = SendRequest(new ClientRequestMsg {LoginReq = new LoginRequestMsg {Token = token}}, _loginRespWaiter, cancellationToken);
            error = _loginRespWaiter.Response?.Reason;
            return _loginRespWaiter.Response?.Success ?? false;
        }

        /// <summary>
        /// Загрузка информации о счетах
        /// </summary>
        internal AccountHeaderMsg[] GetAccountInfos(CancellationToken token, out string error)
        {
            // The receive handler assigns an InfoMsg to this waiter whenever it is unfinished,
            // before any other info waiter, so this reply is matched by flag rather than by
            // RequestId.
            var isSuccessful = SendRequest(new ClientRequestMsg
            {
                InfoReq = new InfoReqMsg
                {
                    Mode = InfoModeEnum.Account,
                    RequestId = _accountListsWaiter.RequestId
                }
            }, _accountListsWaiter, token);

            // error is set only when the wait fails; a missing list still yields an empty array.
            error = isSuccessful ? null : LocalizationStrings.AchAccsReqFailed;
            return _accountListsWaiter.Response?.ToArray() ?? Array.Empty<AccountHeaderMsg>();
        }

        /// <summary>
        /// Загрузка ордеров и скобок
        /// </summary>
        internal OrdersAndBracketsResponse GetOrdersAndBrackets(CancellationToken token, out string error)
        {
            // Sent with no SeqClientId, so the listener's expected id is null; an InfoMsg reaches
            // this listener only when the account waiter is already finished.
            var isSuccessful = SendRequest(new ClientRequestMsg
            {
                InfoReq = new InfoReqMsg
                {
                    Mode = InfoModeEnum.OrdAndPos,
                    RequestId = _providerListener.RequestId
                }
            }, _providerListener, token);

            // The listener's Response is returned as stored; it can also have been set by an order
            // or bracket report that arrived during the wait.
            error = isSuccessful ? null : LocalizationStrings.FailedToLoadOrders;

            return _providerListener.Response;
        }

        /// <summary>
        /// Sends nothing: it waits up to 10 seconds for a balance list the server pushes, and since
        /// the flag is never reset here, later calls return the first stored list while newer lists
        /// go to BalanceAdded.
        /// </summary>
        internal BalanceMsg[] GetBalances(CancellationToken token)
        {
            _balancesRespWaiter.WaitForResponse(TimeSpan.FromSeconds(10), token);

            return _balancesRespWaiter.Response?.ToArray() ?? Array.Empty<BalanceMsg>();
        }

        /// <summary>
        /// Like GetBalances: waits up to 10 seconds for the first pushed daily P&amp;L list; later
        /// lists are raised through DailyPlAdded.
        /// </summary>
        internal DailyPlRespMsg[] GetDailyPL(CancellationToken token)
        {
            _dailyPlWaiter.WaitForResponse(TimeSpan.FromSeconds(10), token);

            return _dailyPlWaiter.Response?.ToArray() ?? Array.Empty<DailyPlRespMsg>();
        }

        /// <summary>
        /// Получить контракт по символу
        /// </summary>
        public ContractRespMsg? GetContract(string fullSymbol, CancellationToken token, out string err)
        {
            // The receive handler stores the first ContractMsg that arrives after SendRequest
            // resets the flag.
            var isSuccessful = SendRequest(new ClientRequestMsg
            {
                ContractReq = new ContractReqMsg
                {
                    FeedSymbol = fullSymbol
                }
            }, _contractRespWaiter, token);
            // Response is returned even when the wait failed, so callers should check err first.
            err = isSuccessful ? null : LocalizationStrings.FailedToContractInfo;

            return _contractRespWaiter.Response;
        }

        /// <summary>
        /// Получить контракт по id контракта
        /// </summary>
        public ContractRespMsg? GetContract(long contractId, CancellationToken token, out string err)
        {
            // Same flow as the symbol lookup, keyed by contract id instead.
            var isSuccess = SendRequest(new ClientRequestMsg
            {
                ContractReq = new ContractReqMsg
                {
                    ContractId = contractId
                }
            }, _contractRespWaiter, token);
            err = isSuccess ? null : LocalizationStrings.FailedToContractInfo;

            return _contractRespWaiter.Response;
        }

        /// <summary>
        /// Загрузка позиций
        /// </summary>
        internal PositionInfoMsg[] GetPositions(CancellationToken token, out string error)
        {
            // Unlike the account and order lists, the position reply is matched by RequestId in
            // the receive handler.
            var isSuccessful = SendRequest(new ClientRequestMsg
            {
                InfoReq = new InfoReqMsg
                {
                    Mode = InfoModeEnum.Positions,
                    RequestId = _positionInfoWaiter.RequestId
                }
            }, _positionInfoWaiter, token);

            error = isSuccessful ? null : LocalizationStrings.FailedLoadPositions;

            // Returns null when no list is stored, unlike GetAccountInfos and GetBalances, which
            // return empty arrays.
            return _positionInfoWaiter.Response?.ToArray();
        }

        #region NewOrder

        /// <summary>
        /// Новый ордер
        /// </summary>
        /// <returns>OrderId ордера или null если создан неуспешно</returns>
        internal long? NewOrder(NewOrderParams orderParams, CancellationToken token, long seqClientId, out string error)
        {
            // LimitPrice is filled from TriggerPrice, and Price from Price.
            var order = new OrderInsertMsg
            {
                AccNumber = orderParams.AccountId,
                ContractId = orderParams.ContractId,
                LimitPrice = orderParams.TriggerPrice,
                OrderType = orderParams.OrderType,
                Price = orderParams.Price,
                Quantity = orderParams.Quantity,
                SeqClientId = orderParams.SeqClientId,
            };
            // Bracket type follows the lists: both non-empty gives StopAndTarget, only stops gives
            // Stop, only targets gives Target; for example one stop and no targets gives Stop with
            // one entry in Stops.
            if (orderParams.StopLossList.Count > 0 || orderParams.TakeProfitList.Count > 0)
            {
                order.BracketStrategy = new BracketStrategyParam();
                if (orderParams.StopLossList.Count > 0 && orderParams.TakeProfitList.Count > 0)
                {
                    order.BracketStrategy.Type = BracketStrategyParam.TypeEnum.StopAndTarget;
                }
                else if (orderParams.StopLossList.Count > 0)
                {
                    order.BracketStrategy.Type = BracketStrategyParam.TypeEnum.Stop;
                }
                else if (orderParams.TakeProfitList.Count > 0)
                {
                    order.BracketStrategy.Type = BracketStrategyParam.TypeEnum.Target;
                }

                foreach (var stop in orderParams.StopLossList)
                {
                    order.BracketStrategy.Stops.Add(stop);
                }

                foreach (var profit in orderParams.TakeProfitList)
                {
                    order.BracketStrategy.Targets.Add(profit);
                }
            }
            var request = new ClientRequestMsg();
            request.Orders.Add(new OrderMsg { OrderInsert = order});

            // The seqClientId parameter appears only in this log line; the order itself and the
            // wait use orderParams.SeqClientId.
            Log($"{LocalizationStrings.NewOrderFormat}{LogFormattingHelper.DescribeSingular(order)}, {LocalizationStrings.RequestId} {seqClientId}, {LocalizationStrings.SeqClientId} {orderParams.SeqClientId}", LoggingLevel.Trading);

            // Passing the order's SeqClientId lets VerifyResponse accept only reports for this
            // order; the method returns the OrgServerId of the reported order whose SeqClientId
            // matches, or null when none does.
            if (!SendRequest(request, _providerListener, token, orderParams.SeqClientId, true))
                error = LocalizationStrings.OcoSending;
            else
                error = _providerListener.Response.FormattedError;

            //SeqClientId из запроса был использован ТОЛЬКО для обработки ответа сервера на запрос на вставку ордера. Но мало того, просто указать TransactionId ордера его биржевыми параметрами
            //из полученного репорта тоже не получится, поскольку на каждый ордер мы можем получить ДО 2 отчетов от сервера (подтверждения количества и 
            //цен ордера - то есть отчетов об ожидании) 
            //далее все равно мы опираемся на ORG серверный id ордера

            return _providerListener.Response?.OrderInfos.FirstOrDefault(o => o.SeqClientId == orderParams.SeqClientId)?.OrgServerId;
        }
        #endregion

        /// <summary>
        /// Модификация ордера
        /// </summary>
        internal bool ModifyOrder(ModifyOrderParams orderParams, CancellationToken token, out string error)
        {
            // One request can carry up to three kinds of entries, in this order: the parent
            // modify, one bracket insert, then one bracket modify per entry.
            var request = new ClientRequestMsg();
            if (orderParams.NeedUpdateParentOrder)
            {
                var order = new OrderModifyMsg
                {
                    AccNumber = orderParams.AccNumber,
                    ContractId = orderParams.ContractId,
                    OrgServerId = orderParams.OrgServerId
                };

                // Only supplied values are set, so null fields are left out of the modify message.
                if (orderParams.Quantity != null)
                    order.Quantity = orderParams.Quantity.Value;
                if (orderParams.TriggerPrice != null)
                    order.LimitPrice = orderParams.TriggerPrice.Value;
                if (orderParams.Price != null)
                    order.Price = orderParams.Price.Value;
                if (orderParams.NewSeqClientId != null)
                    order.NewSeqClientId = orderParams.NewSeqClientId.Value;

                request.Orders.Add(new OrderMsg {OrderModify = order});
            }
            if (orderParams.NeedPlaceBrackets)
            {
                var bracketParam = new BracketStrategyParam();

                // Same type rule as NewOrder; when both lists are empty no Type is set.
                if (orderParams.InsertStopBrackets.Count > 0 && orderParams.InsertTargetBrackets.Count > 0)
                    bracketParam.Type = BracketStrategyParam.TypeEnum.StopAndTarget;
                else if (orderParams.InsertStopBrackets.Count > 0)
                    bracketParam.Type = BracketStrategyParam.TypeEnum.Stop;
                else if (orderParams.InsertTargetBrackets.Count > 0)
                    bracketParam.Type = BracketStrategyParam.TypeEnum.Target;

                foreach (var stop in orderParams.InsertStopBrackets)
                {
                    bracketParam.Stops.Add(stop);
                }

                foreach (var target in orderParams.InsertTargetBrackets)
                {
                    bracketParam.Targets.Add(target);
                }
                // The new brackets hang on the parent through OrgServerId and carry the listener's
                // RequestId.
                request.Orders.Add(new OrderMsg { BracketInsert = new BracketInsertMsg{
                    AccNumber = orderParams.AccNumber,
                    BracketStrategy = bracketParam,
                    ParentOrderId = orderParams.OrgServerId,
                    RequestId = _providerListener.RequestId,
                }
                });
            }

            if (orderParams.NeedModifyBrackets)
            {
                // The key of each entry is the bracket id and the value its new parameters.
                foreach (var kvp in orderParams.ModifyBrackets)
                {
                    request.Orders.Add(new OrderMsg { BracketModify = new BracketModifyMsg
                    {
                        AccNumber = orderParams.AccNumber,
                        BracketId = kvp.Key,
                        BracketParam = kvp.Value,
                        ParentOrderId = orderParams.OrgServerId
                    }});
                }
            }

            // NewSeqClientId is what VerifyResponse checks reports against; if no flag is set, a
            // request with no order entries is still sent.
            if (!SendRequest(request, _providerListener, token, orderParams.NewSeqClientId, true))
                error = LocalizationStrings.OrderChangeError;
            else
                error = _providerListener.Response.FormattedError;

            // Success means the reply carried no formatted error.
            return string.IsNullOrEmpty(error);
        }

        /// <summary>
        /// Отмена ордера
        /// </summary>
        internal bool CancelOrder(long accountId, long orderSeverId, CancellationToken token, out string error)
        {
            // Sent without a SeqClientId, so the listener's expected id is null for this wait.
            var request = new ClientRequestMsg();
            request.Orders.Add(new OrderMsg { OrderRemove = new OrderRemoveMsg { AccNumber = accountId, OrgServerId = orderSeverId}});
            if (!SendRequest(request, _providerListener, token))
                error = LocalizationStrings.OrderCancelError;
            else 
                error = _providerListener.Response.FormattedError;

            return string.IsNullOrEmpty(error);
        }

        /// <summary>
        /// Flattens one contract on one account with the Flat action and waits on the cancel/flat
        /// waiter.
        /// </summary>
        internal bool CancelFlatSimple(long contractId, long accountId, CancellationToken token, out string error)
        {
            var request = new ClientRequestMsg
            {
                CancelFlatReq = new CancelFlatReqMsg
            {
                Action = CancelFlatReqMsg.ActionEnum.Flat,
                AccNumber = accountId,
                ContractsIds = [contractId] //one at the time
            }
            };
            // The error is the first non-empty per-entry error in the reply; none means success.
            if (!SendRequest(request, _cancelFlatWaiter, token))
                error = LocalizationStrings.Exception24;
            else
                error = _cancelFlatWaiter.Response.Errors.FirstOrDefault(s => !string.IsNullOrEmpty(s.Error))?.Error;
            return string.IsNullOrEmpty(error);
        }

        /// <summary>
        /// No contract filter is set, so the cancel covers the whole account.
        /// </summary>
        internal bool CancelAllOrdersByAccount(long accountId, CancellationToken token, out string error)
        {
            return CancelAllOrders(accountId, null, token, out error);
        }

        /// <summary>
        /// Limits the cancel to the one contract on the account.
        /// </summary>
        internal bool CancelAllOrdersByInstr(long accountId, long contractId, CancellationToken token, out string error)
        {
            return CancelAllOrders(accountId, contractId, token, out error);
        }

        /// <summary>
        /// Links the given orders into one StopsLimits OCO group; the report's Reason, when
        /// present, becomes the error.
        /// </summary>
        internal bool CreateOcoGroup(long accountId, long[] orderIds, CancellationToken token, out string error)
        {
            var request = new ClientRequestMsg
            {
                Orders =
                {
                    new OrderMsg
                    {
                        OcoGroupCreate = new OcoGroupCreateMsg
                        {
                            AccNumber = accountId,
                            OcoLinkedOrderIds = orderIds,
                            Type = OcoGroupCreateMsg.GroupTypeEnum.StopsLimits
                        }
                    }
                }
            };
            if (!SendRequest(request, _ocoReportWaiter, token))
                error = LocalizationStrings.Exception25;
            else
                error = _ocoReportWaiter.Response?.Reason;

            return string.IsNullOrEmpty(error);
        }

        #region Cancel functionality

        /// <summary>
        /// Action is Cancel; AccNumber and ContractsIds are set only when given, so null leaves
        /// them out of the message.
        /// </summary>
        private bool CancelAllOrders(long? accNumber, long? instrumentId, CancellationToken token, out string error)
        {
            var request = new ClientRequestMsg
            {
                CancelFlatReq = new CancelFlatReqMsg { Action = CancelFlatReqMsg.ActionEnum.Cancel }
            };
            if (accNumber != null)
                request.CancelFlatReq.AccNumber = accNumber.Value;
            if (instrumentId != null)
                request.CancelFlatReq.ContractsIds = new[] {instrumentId.Value};

            // Same error rule as CancelFlatSimple: the first non-empty per-entry error, or
            // success.
            if (!SendRequest(request, _cancelFlatWaiter, token))
                error = LocalizationStrings.CancelOrdersFormat;
            else
                error = _cancelFlatWaiter.Response.Errors.FirstOrDefault(s => !string.IsNullOrEmpty(s.Error))?.Error;

            return string.IsNullOrEmpty(error);
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Обработчик ошибок WSS соединения
        /// </summary>
        private void Wss_OnError(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
        {
            // Stored so Connect can return it, and logged whether or not debug logging is on.
            _error = e.Exception.GetFullMessageRecursive();
            Core.Instance.Loggers.Log(_error, LoggingLevel.Error, ConnectionName);
        }

        /// <summary>
        /// Обработчик закрытия WSS соединения
        /// </summary>
        private void Wss_OnClosed(object sender, EventArgs e)
        {
            // Only logs; IsConnected reflects the closed socket through its state.
            Core.Instance.Loggers.Log(LocalizationStrings.ClosedWSS, LoggingLevel.Trading, ConnectionName);
        }

        /// <summary>
        /// Обработчик сообщений от сервера
        /// </summary>
        private void Wss_OnDataReceived(object sender, WebSocket4Net.DataReceivedEventArgs e)
        {
            // Each binary frame is one ServerResponseMsg; several sections can be set at once and
            // each is checked on its own, in this order.
            using var serverMsg = new MemoryStream(e.Data);
            var listener = Serializer.Deserialize<ServerResponseMsg>(serverMsg);

            // Only the first login reply after the flag reset is kept.
            if (listener.LoginMsg != null && !_loginRespWaiter.isFinish)
            {
                _loginRespWaiter.Response = listener.LoginMsg;
                _loginRespWaiter.isFinish = true;
            }
            // Every pong overwrites the stored one and completes the waiter.
            if (listener.Pong != null)
            {
                _pongWaiter.Response = listener.Pong;
                _pongWaiter.isFinish = true;
            }
            if (listener.InfoMsg != null)
            {
                // Routing is by flag: an unfinished account waiter takes the InfoMsg; otherwise an
                // unfinished provider listener does. For example, once GetAccountInfos has
                // finished, the InfoMsg answering GetOrdersAndBrackets goes to the listener.
                if (!_accountListsWaiter.isFinish)
                {
                    _accountListsWaiter.Response = listener.InfoMsg.AccountLists;
                    _accountListsWaiter.isFinish = true;
                }
                else if (!_providerListener.isFinish)
                {
                    _providerListener.Response = new OrdersAndBracketsResponse
                    {
                        BracketsInfos = listener.InfoMsg.BracketLists,
                        OrderInfos = listener.InfoMsg.OrderLists,
                        RequestId = listener.InfoMsg.RequestId
                    };
                    _providerListener.isFinish = true;
                }

                // Checked separately from the branch above, so one InfoMsg can fill both that
                // waiter and the position waiter.
                if (listener.InfoMsg.RequestId == _positionInfoWaiter.RequestId)
                {
                    _positionInfoWaiter.Response = listener.InfoMsg.PositionLists;
                    _positionInfoWaiter.isFinish = true;
                }
            }
            
            if (listener.OcoGroupReport != null)
            {
                // Only the first report after the flag reset completes the wait.
                if (!_ocoReportWaiter.isFinish)
                {
                    _ocoReportWaiter.Response = listener.OcoGroupReport;
                    _ocoReportWaiter.isFinish = true;
                }
            }
            if (listener.ContractMsg != null)
            {
                // Only the first contract reply after the flag reset is kept.
                if (!_contractRespWaiter.isFinish)
                {
                    _contractRespWaiter.Response = listener.ContractMsg;
                    _contractRespWaiter.isFinish = true;
                }
            }

            //обработчик баланса счетов
            if (listener.BalanceInfoes.Count > 0)
            {
                // The first list completes GetBalances; every later list is raised one balance at
                // a time.
                if (!_balancesRespWaiter.isFinish)
                {
                    _balancesRespWaiter.Response = listener.BalanceInfoes;
                    _balancesRespWaiter.isFinish = true;
                }
                else
                {
                    foreach (var balanceRep in listener.BalanceInfoes)
                    {
                        BalanceAdded?.Invoke(balanceRep);
                    }
                }
            }

            if (listener.BracketInsertReport != null)
            {
                // The server's Reason becomes OverrideError, which feeds the error the waiting
                // method reads.
                var resp = new OrdersAndBracketsResponse
                {
                    RequestId = listener.BracketInsertReport.RequestId,
                    OverrideError = listener.BracketInsertReport.Reason,
                };
                
                // Unlike order reports, this completes the listener without a VerifyResponse
                // check.
                if (!_providerListener.isFinish)
                {
                    _providerListener.Response = resp;
                    _providerListener.isFinish = true;
                }

                //подписчики на репорты ордеров
                OrderAdded?.Invoke(resp); //колбэк после вызова OrderInsert/OrderModify
            }
            if (listener.OrderInfoes.Count > 0)
            {
                // Sorted by SeqServerId in place, so the log, VerifyResponse and subscribers see
                // reports in server order.
                listener.OrderInfoes.Sort((s, t) => s.SeqServerId.CompareTo(t.SeqServerId));

                foreach (var orderInfo in listener.OrderInfoes)
                {
                    Log($"{LocalizationStrings.ReceivedRecords}{LogFormattingHelper.DescribeSingular(orderInfo)}, isFirst: {_providerListener.isFinish}, expSeqId: {_providerListener.SeqClientId}", LoggingLevel.Trading);
                }

                var updatedOrder = new OrdersAndBracketsResponse
                {
                    BracketsInfos = listener.BracketInfoes,
                    OrderInfos = listener.OrderInfoes,
                };

                // The listener completes only when it is waiting and VerifyResponse accepts the
                // batch; clearing SeqClientId afterwards drops the expected id.
                if (!_providerListener.isFinish && _providerListener.VerifyResponse(updatedOrder))
                {
                    _providerListener.Response = updatedOrder;
                    _providerListener.isFinish = true;
                    _providerListener.SeqClientId = default!;;
                }

                //подписчики на репорты ордеров
                OrderAdded?.Invoke(updatedOrder); //колбэк после вызова OrderInsert/OrderModify
            }
            else
            {
                //если без ордеров но есть брекеты - репортим об их изменениях
                if (listener.BracketInfoes.Count > 0)
                {
                    // Brackets with no order reports are verified and raised the same way as order
                    // batches.
                    var updatedBrackets = new OrdersAndBracketsResponse
                    {
                        BracketsInfos = listener.BracketInfoes,
                    };

                    if (!_providerListener.isFinish && _providerListener.VerifyResponse(updatedBrackets))
                    {
                        _providerListener.Response = updatedBrackets;
                        _providerListener.isFinish = true;
                        _providerListener.SeqClientId = default!;;
                    }

                    OrderAdded?.Invoke(updatedBrackets); //колбэк после вызова OrderInsert/OrderModify
                }
            }

            //подписчики на репорты позиций
            foreach (var item in listener.TradeReports)
            {
                // Trade, fill and position reports never complete a waiter; they go straight to
                // subscribers.
                TradeReportAdded?.Invoke(item);//колбэк после вызова NewPosOrder
            }

            //подписчики на репорты фигллов
            foreach (var item in listener.FillTradeReports)
            {
                FillTradeReportAdded?.Invoke(item);//колбэк после вызова NewPosOrder
            }

            foreach (var item in listener.PositionInfoes)
            {
                PositionChanged?.Invoke(item);
            }

            if (listener.DailyPls.Count > 0)
            {
                // Same rule as balances: the first list completes GetDailyPL, later lists go to
                // DailyPlAdded.
                if (!_dailyPlWaiter.isFinish)
                {
                    _dailyPlWaiter.Response = listener.DailyPls;
                    _dailyPlWaiter.isFinish = true;
                }
                else
                {
                    foreach (var daily in listener.DailyPls)
                    {
                        DailyPlAdded?.Invoke(daily);
                    }
                }
            }

            if (listener.LoggedOff != null)
            {
                // The socket is not closed here; the flag alone makes IsConnected false.
                _error = listener.LoggedOff.Reason;
                _isLoggedOff = true;

                Core.Instance.Loggers.Log(LocalizationStrings.DisconnectedRemotely + listener.LoggedOff.Reason, LoggingLevel.Error, ConnectionName);
            }
            if (listener.CancelFlatMsg != null)
            {
                // Every cancel/flat reply overwrites the stored one and completes the waiter.
                _cancelFlatWaiter.Response = listener.CancelFlatMsg;
                _cancelFlatWaiter.isFinish = true;
            }
        }

        /// <summary>
        /// Ping сервера
        /// </summary>
        private void PingWService(object state)
        {
            // Runs on a timer thread every 10 seconds once Connect has logged in.
            Log(LocalizationStrings.Ping, LoggingLevel.Trading);

            // This 10-second token ends the pong wait sooner than SendRequest's own 60-second cap.
            using (var cts = new CancellationTokenSource(TimeSpan.FromSeconds(10)))
            {
                _pingTimeStopwatch.Restart();
                try
                {
                    // waitForResponse is false, so a ping never changes RoundTripTime.
                    SendRequest(new ClientRequestMsg { Ping = new PingMsg { Connected = true } }, _pongWaiter, cts.Token, null, false);
                }
                catch (Exception e)
                {
                    // A ping the socket can't send (closing under a disconnect that came while the timer ran) is
                    // logged: thrown on the timer's thread, it ended the process.
                    Log(e.Message, LoggingLevel.Error);
                    return;
                }
                // Reached both when the pong arrived and when the wait timed out, so PingTime can
                // equal the timeout.
                _pingTimeStopwatch.Stop();

                PingTime = _pingTimeStopwatch.Elapsed;

                // A cancelled token means the 10 seconds ran out before the pong.
                if (cts.IsCancellationRequested)
                    Log($"{LocalizationStrings.PingBrokenByTimeout}{PingTime}{LocalizationStrings.PingTimeoutSuffix}", LoggingLevel.Error);
                if (_pongWaiter.isFinish)
                    Log(LocalizationStrings.PingMsgReceived, LoggingLevel.Trading);
            }
        }
        /// <summary>
        /// Метод отправления сообщения брокеру и его сериализации
        /// </summary>
        /// <param name="request">Сообщение для отправки</param>
        /// <param name="waiter">Объект Response - в котором ожидается ответ от брокера</param>
        /// <param name="token">Токен отмены ожидания</param>
        /// <param name="seqClientId">ClientSeqId вызывающего метода (вяжется на номер ответа сервера на запрос, чтобы матчить ответ сервера вызывающему методу)</param>
        /// <param name="waitForResponse">Измерять время ответа брокера или нет</param>
        /// <returns>true, если сообщение было отправлено и ответ получен</returns>
        private bool SendRequest(ClientRequestMsg request, ResponseWaiterBase waiter, CancellationToken token,
            int? seqClientId = null, bool waitForResponse = true)
        {
            // The lock covers both send and wait, so a pending request can hold off pings and
            // other requests for up to 60 seconds.
            lock (_syncRoot)
            {
                Stopwatch? timeout = null;
                try
                {
                    // Cleared before sending so a reply that arrives right after the send is
                    // captured.
                    if (waiter != null)
                        waiter.isFinish = false;
                    // Any call without an id sets the expected id to null.
                    if (waiter is ProviderListener pl)
                        pl.SeqClientId = seqClientId;

                    byte[] buffer;
                    using (var msg = new MemoryStream())
                    {
                            Serializer.Serialize(msg, request);
                        buffer = msg.ToArray();
                    }

                    if (waitForResponse)
                        timeout = Stopwatch.StartNew();

                    // Sent as one binary frame.
                    _wss.Send(buffer, 0, buffer.Length);

                    if (waiter != null)
                    {
                        // Ends at 60 seconds or on the caller's token, whichever comes first; the
                        // result says whether the reply arrived.
                        var isSuccess = waiter.WaitForResponse(TimeSpan.FromSeconds(60), token);
                        if (isSuccess && timeout != null)
                        {
                            timeout.Stop();
                            RoundTripTime = timeout.Elapsed;
                        }
                        return isSuccess;
                    }

                    return true;
                }
                catch (Exception e)
                {
                    // Any failure in serializing, sending or waiting is rethrown as a plain
                    // Exception that keeps only the inner message, with a localized prefix.
                    throw new Exception($"{LocalizationStrings.ExecuteActionFormat}{e.Message}");
                }
                finally
                {
                    // Stops the stopwatch on every path, including a throw.
                    timeout?.Stop();
                }
            }
        }

        /// <summary>
        /// Log debug
        /// </summary>
        private void Log(string msg, LoggingLevel logLevel = LoggingLevel.Trading)
        {
            // Debug logging is opt-in through the constructor flag.
            if (!_isLogActivated)
                return;
            // Prefixes the managed thread id, for example "[7]: Ping", to tell timer, receive and
            // caller threads apart.
            Core.Instance.Loggers.Log($"[{Environment.CurrentManagedThreadId}]: {msg}", logLevel, ConnectionName);
        }
        #endregion

    }
}
