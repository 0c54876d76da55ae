/*
 * Wraps one user's session with the ProjectX REST service and its two SignalR hubs. Connect logs
 * in with a device-bound verification key and stores the bearer token. It then starts a 23.5-hour
 * session timer and a 5-second ping timer, and opens a market-data hub and a user-data hub. Each
 * REST call waits on a rate limiter and goes through SendRestRequest, which turns any exception
 * into a failed response object. Subscriptions are recorded so Resubscribe can replay them, hub
 * messages are turned into the client's events, and Disconnect runs its teardown at most once.
 */
using Duende.IdentityModel;
using Microsoft.AspNetCore.Http.Connections.Client;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using Platform.Utils;
using ProjectXVendor.API.REST.ErrorHandlers;
using ProjectXVendor.API.REST.Models;
using ProjectXVendor.API.REST.RateLimiters;
using ProjectXVendor.API.REST.Requests;
using ProjectXVendor.API.REST.Responses;
using ProjectXVendor.API.RTD;
using ProjectXVendor.API.RTD.Models;
using ProjectXVendor.API.RTD.Responses;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using TradingPlatform.BusinessLayer;
using HttpClient = System.Net.Http.HttpClient;

namespace ProjectXVendor.API.Clients
{
    /// <summary>
    /// Every REST method blocks the calling thread until its HTTP call returns. Private calls and
    /// subscriptions need a successful Connect first, because they read sessionToken and the hub
    /// connections that Connect creates.
    /// </summary>
    internal class ProjectXClient
    {
        /// <summary>
        /// Credentials kept for the login request. The username also feeds GenerateVerifyKey, so it
        /// must be assigned before that call in the constructor.
        /// </summary>
        private readonly string username;
        private readonly string password;
        /// <summary>
        /// Sent unchanged as the X-App-Type header on every private request.
        /// </summary>
        private const string APP_TYPE = "Mitano-desktop";
        /// <summary>
        /// Platform version string, sent as the X-App-Version header.
        /// </summary>
        private readonly string appVersion;
        /// <summary>
        /// Raw device identifier. It goes as-is into the login body, while private requests carry
        /// only its hash.
        /// </summary>
        private readonly string deviceId;
        /// <summary>
        /// Computed once in the constructor from username and deviceId, and sent as VerifyKey at
        /// login.
        /// </summary>
        private readonly string verificationKey;
        /// <summary>
        /// Base64 of the SHA-256 of deviceId, which is always 44 characters. It is sent as the
        /// X-Device-Id header.
        /// </summary>
        private readonly string hashedDeviceId;
        /// <summary>
        /// Supplies the REST base URL and the two hub endpoints. The REST URL is joined directly to
        /// paths such as "Auth/loginApp", so it must end with a slash.
        /// </summary>
        private readonly ProjectXClientSettings settings;

        /// <summary>
        /// Parses every REST response body, reading dates as UTC.
        /// </summary>
        private readonly JsonSerializer jsonSerializer;
        /// <summary>
        /// Raises OnShutdownSignal when the session period elapses. Connect starts it and
        /// Disconnect disposes it.
        /// </summary>
        private readonly System.Timers.Timer sessionTimer;
        /// <summary>
        /// In milliseconds: 84,600,000 ms is 84,600 s, which is 23.5 hours.
        /// </summary>
        private const int SESSION_TIME = 84600000;

        // Session token
        private string sessionToken;

        /// <summary>
        /// Sent as Limit in every history request, so one call returns at most 1000 bars.
        /// GetCandleHistory also passes it to WaitOne as a 1000 ms pause between retries.
        /// </summary>
        public const int MAX_CANDLE_HISTORY_BAR_COUNT = 1000; // undocumented
        /// <summary>
        /// Upper bound on history requests per GetCandleHistory call, counting the first one.
        /// </summary>
        private const int NUMBER_ATTEMPTS_LOAD_HISTORY = 3;

        // Rate limiting - 200 per 1 minute
        private readonly ProjectXRateLimiter generalRateLimiter;
        // History download rate limiting - 50 per 30 seconds
        private readonly ProjectXRateLimiter historyRateLimiter;

        #region RTD

        /// <summary>
        /// Both hubs are null until Connect obtains a token and are stopped in Disconnect. Every
        /// subscribe method needs Connect to have run first.
        /// </summary>
        private HubConnection hubMarketDataConnection;
        private HubConnection hubUserDataConnection;
        /// <summary>
        /// Keys passed to SetupRTDEvents, Resubscribe and RTDConnectionReconnected. Any name other
        /// than the market one selects the user-data hub.
        /// </summary>
        private const string MARKET_DATA_RTD_CONNECTION_NAME = "MarketDataHub";
        private const string USER_DATA_RTD_CONNECTION_NAME = "UserDataHub";

        /// <summary>
        /// One entry per contract Id with at least one market-data subscription. Hub messages for
        /// Ids that are not in it are dropped by the handlers.
        /// </summary>
        private readonly ConcurrentDictionary<string, ProjectXRTDSubscriber> subscribers;
        /// <summary>
        /// Active subscribe types per contract Id. Each set is locked on its own because HashSet is
        /// not thread-safe.
        /// </summary>
        private readonly ConcurrentDictionary<string, HashSet<ProjectXSubscribeType>> subscribedTypes = new ConcurrentDictionary<string, HashSet<ProjectXSubscribeType>>();
        /// <summary>
        /// Accounts passed to SubscribeUserData, and replayed by Resubscribe. UnsubscribeUserData
        /// leaves them in place.
        /// </summary>
        private readonly List<int> subscribedAccounts;

        /// <summary>
        /// Fires PingPongTimerHandler every 5 seconds, from Connect until Disconnect.
        /// </summary>
        private readonly System.Timers.Timer pingPongTimer;
        private const int PING_PONG_INTERVAL = 5000;  // 5 seconds
        /// <summary>
        /// The exact body that Status/ping must return for SendPong to report success.
        /// </summary>
        private const string PONG_RESPONSE = "pong";
        /// <summary>
        /// Duration of the last successful SendPong call, including creating its HttpClient. It is
        /// left unchanged when a ping fails.
        /// </summary>
        public TimeSpan RoundTripTime { get; private set; }

        #endregion RTD

        #region Connection checker

        private Ping Ping;

        #endregion Connection checker

        #region Lock

        /// <summary>
        /// Set by the first Disconnect so that later calls return at once. It is read and written
        /// only while lockDisconnect is held.
        /// </summary>
        private bool isDisconnected;
        /// <summary>
        /// Binary semaphore, with count 1 and maximum 1, that serialises Disconnect calls.
        /// </summary>
        private readonly SemaphoreSlim lockDisconnect;

        #endregion

        #region Events

        /// <summary>
        /// Market-data events are raised from hub handlers with the subscriber's contract. For each
        /// contract, the first order book arrives as a snapshot and every later one as an update.
        /// </summary>
        public event ProjectXQuoteReceiveEvent OnNewQuote;
        public event ProjectXLastReceiveEvent OnNewLast;
        public event ProjectXDayBarReceiveEvent OnNewDayBar;
        public event ProjectXOrderBookSnapshotReceiveEvent OnNewOrderBookSnapshot;
        public event ProjectXOrderBookUpdateReceiveEvent OnNewOrderBookUpdate;
        /// <summary>
        /// User-data callbacks invoked from hub message handlers. The bool passed to
        /// OnPositionsUpdated is true when the server reports the position as deleted.
        /// </summary>
        public Action<ProjectXAccount> OnAccountsUpdated;
        public Action<ProjectXOrder> OnOrdersUpdated;
        public Action<ProjectXPosition, bool> OnPositionsUpdated;
        public Action<ProjectXTrade> OnTradesUpdated;
        /// <summary>
        /// Raised in three cases: the market hub closes, the session timer elapses, or a ping
        /// fails.
        /// </summary>
        public Action OnShutdownSignal;

        /// <summary>
        /// Raised when the user hub sends a GatewayLogout message.
        /// </summary>
        public Action OnUserDisconnect;
        public Action OnAccountDeleted;

        #endregion

        /// <summary>
        /// Only sets up state; no network call happens until Connect. Both timers are created
        /// stopped.
        /// </summary>
        public ProjectXClient(string username, string password, ProjectXClientSettings settings)
        {
            this.username = username;
            this.password = password;
            this.settings = settings;

            this.deviceId = Encryptor.UnicDeviceId;
            // GenerateVerifyKey reads username and deviceId, so this line must stay after both
            // assignments.
            this.verificationKey = this.GenerateVerifyKey();
            this.hashedDeviceId = Convert.ToBase64String(SHA256.HashData(Encoding.UTF8.GetBytes(this.deviceId)));
            this.appVersion = Core.Instance.CurrentVersion.ToString();

            // A single serializer shared by every REST response; dates are read as UTC.
            this.jsonSerializer = new JsonSerializer();
            this.jsonSerializer.DateTimeZoneHandling = DateTimeZoneHandling.Utc;

            // AutoReset makes the timer fire every 23.5 hours, not just once, until Disconnect
            // stops it.
            this.sessionTimer = new System.Timers.Timer(SESSION_TIME);
            this.sessionTimer.Elapsed += this.SessionTimer_Elapsed;
            this.sessionTimer.AutoReset = true;

            // Rate limiting - 200 per 1 minute for general requests
            this.generalRateLimiter = new ProjectXRateLimiter(200, 60);
            
            // Rate limiting - 50 per 30 seconds for history requests
            this.historyRateLimiter = new ProjectXRateLimiter(50, 30);

            this.subscribers = new ConcurrentDictionary<string, ProjectXRTDSubscriber>();
            this.subscribedAccounts = [];

            // Repeats every 5 seconds because AutoReset is set below.
            this.pingPongTimer = new System.Timers.Timer(PING_PONG_INTERVAL);
            this.pingPongTimer.Elapsed += this.PingPongTimerHandler;
            this.pingPongTimer.AutoReset = true;

            this.Ping = new Ping();

            // Lock
            this.lockDisconnect = new SemaphoreSlim(1, 1);
        }

        /// <summary>
        /// Blocks until the login and both hub starts have finished. It returns true only when a
        /// token was received and error is still empty. When no token comes back, no timer starts
        /// and no hub is created.
        /// </summary>
        internal virtual bool Connect(CancellationToken token, out string error)
        {
            // Get Auth token
            string token_data = this.GetAuthToken(token, out error);

            // Init and open data connection
            if (!string.IsNullOrEmpty(token_data))
            {
                // Stored before the hubs are built, because their AccessTokenProvider lambdas and
                // every private REST call read this field.
                this.sessionToken = token_data;
                
                // Start session timer
                this.sessionTimer.Start();
                
                // Start ping-pong timer
                this.pingPongTimer.Start();

                // Create connection for market data RTD
                this.hubMarketDataConnection = new HubConnectionBuilder().WithUrl($"{this.settings.MarketRTDEndPoint}?access_token={this.sessionToken}", options =>
                {
                    // SkipNegotiation only works with the WebSockets transport, which is why both
                    // are set together. The client connects straight to the endpoint without a
                    // negotiate request.
                    options.SkipNegotiation = true;
                    options.Transports = Microsoft.AspNetCore.Http.Connections.HttpTransportType.WebSockets;
                    // Returns the field's value at each call, not the value it had when the hub
                    // was built.
                    options.AccessTokenProvider = () =>
                    {
                        return Task.FromResult(this.sessionToken);
                    };
                })
                .AddNewtonsoftJsonProtocol()
                .Build();
                
                // StartAsync is waited on, so the hub is connected before the method returns.
                // A start failure is reported through error.
                try
                {
                    // A cancelled token makes StartAsync throw, and that lands in the catch like
                    // any other start failure.
                    this.hubMarketDataConnection.StartAsync(token).GetAwaiter().GetResult();
                }
                catch (Exception ex)
                {
                    error = ex.Message;
                }

                // Handlers are registered only after StartAsync has returned.
                this.SetupRTDEvents(MARKET_DATA_RTD_CONNECTION_NAME);
                // Only the market hub's Closed event raises OnShutdownSignal. The lambda parameter
                // hides the out error and is ignored.
                this.hubMarketDataConnection.Closed += error =>
                {
                    this.OnShutdownSignal?.Invoke();
                    return Task.CompletedTask;
                };

                // Create connection for user data RTD
                this.hubUserDataConnection = new HubConnectionBuilder().WithUrl($"{this.settings.UserRTDEndPoint}?access_token={this.sessionToken}", options =>
                {
                    options.SkipNegotiation = true;
                    options.Transports = Microsoft.AspNetCore.Http.Connections.HttpTransportType.WebSockets;
                    options.AccessTokenProvider = () =>
                    {
                        return Task.FromResult(this.sessionToken);
                    };
                })
                .AddNewtonsoftJsonProtocol()
                .Build();
                
                try
                {
                    this.hubUserDataConnection.StartAsync(token).GetAwaiter().GetResult();
                }
                catch (Exception ex)
                {
                    // Replaces any message left by the market hub start, so when both hubs fail,
                    // error holds only the user hub's failure.
                    error = ex.Message;
                }

                this.SetupRTDEvents(USER_DATA_RTD_CONNECTION_NAME);
            }

            // Example: a token is received but the user hub fails to start. Error is then
            // non-empty, so the method returns false even though both timers are running.
            return string.IsNullOrEmpty(error) && !string.IsNullOrEmpty(token_data);
        }

        /// <summary>
        /// The teardown runs at most once; later or concurrent calls wait on the semaphore, see
        /// isDisconnected and return. The order is timers, then REST logout, then the market hub,
        /// then the user hub. Any exception stops the remaining steps and is only logged, and the
        /// flag stays set.
        /// </summary>
        internal virtual async Task Disconnect()
        {
            #region Lock

            await this.lockDisconnect.WaitAsync();

            #endregion

            try
            {
                // The early return still passes through finally, so the semaphore is released.
                if (this.isDisconnected)
                    return;
                this.isDisconnected = true;

                // Stop session timer
                this.sessionTimer.Stop();
                // With the handler removed and the timer disposed, no further session shutdown
                // signal can come from it.
                this.sessionTimer.Elapsed -= this.SessionTimer_Elapsed;
                this.sessionTimer.Dispose();

                // Stop ping-pong timer
                this.pingPongTimer.Stop();
                // Same teardown as the session timer, so no ping can run after this point.
                this.pingPongTimer.Elapsed -= this.PingPongTimerHandler;
                this.pingPongTimer.Dispose();

                // Logout
                this.LogOutSession(out string error);
                // Logout runs while the token is still set and before the hubs stop. A logout
                // error is logged, and teardown carries on.
                if (!string.IsNullOrEmpty(error))
                {
                    Core.Instance.Loggers.Log("ProjectX disconnect error : " + error, LoggingLevel.Trading);
                }

                // Stop connection for market data RTD
                await this.hubMarketDataConnection.StopAsync();
                // If Connect never got a token, this hub is null. The call above then throws and
                // the catch logs it, skipping the user hub.
                await this.hubMarketDataConnection.DisposeAsync();

                // Stop connection for user data RTD
                await this.hubUserDataConnection.StopAsync();
                await this.hubUserDataConnection.DisposeAsync();
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log("ProjectX disconnect exception : " + e.Message, LoggingLevel.Trading);
            }
            finally
            {
                #region Lock

                // Released in finally, so neither a throwing step nor the early return can leave
                // the semaphore held.
                this.lockDisconnect.Release();

                #endregion
            }
        }

        /// <summary>
        /// Posts the credentials to Auth/loginApp without a bearer header. A parsed login response
        /// returns its Token even when Success is false; in that case error holds the login error
        /// handler's text for the error code. A null response returns an empty token with "Invalid
        /// response".
        /// </summary>
        private string GetAuthToken(CancellationToken token, out string error)
        {
            // AppId is built by turning each numeric element of the five holder arrays into a char
            // and joining the five strings with hyphens.
            ProjectXLoginRequest request = new ProjectXLoginRequest()
            {
                UserName = this.username,
                Password = this.password,
                DeviceId = this.deviceId,
                AppId = String.Join("-", [
                    new string(ProjectXSecretHolder.FIRST_PART_APP_ID.Select(i => (char)i).ToArray()),
                    new string(ProjectXSecretHolder.SECOND_PART_APP_ID.Select(i => (char)i).ToArray()),
                    new string(ProjectXSecretHolder.THIRD_PART_APP_ID.Select(i => (char)i).ToArray()),
                    new string(ProjectXSecretHolder.FOURTH_PART_APP_ID.Select(i => (char)i).ToArray()),
                    new string(ProjectXSecretHolder.FIFTH_PART_APP_ID.Select(i => (char)i).ToArray()),
                ]),
                VerifyKey = this.verificationKey,
            };

            // Starts empty, so a successful login leaves error empty.
            error = string.Empty;
            ProjectXRestResponseBase baseHttpResponse = this.SendPublicPostRequest<ProjectXRestResponseAuthToken>(
                this.settings.RestEndPoint,
                "Auth/loginApp",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return string.Empty;
            }

            // Only the login response type carries a token. The helper's own failure object falls
            // through to the empty return below.
            if (baseHttpResponse is ProjectXRestResponseAuthToken httpResponse)
            {
                if (!baseHttpResponse.Success)
                {
                    var errorHandler = new ProjectXLoginErrorHandler();
                    error = errorHandler.GetErrorDescription(baseHttpResponse.ErrorCode);
                }

                return httpResponse.Token;
            }

            // Reached when the send helper returns its base failure object instead of a parsed
            // login response.
            return string.Empty;
        }

        /// <summary>
        /// The pattern shared by the search methods below: wait for a general rate-limit slot, then
        /// post. A null result becomes "Invalid response" with an empty array. A typed result
        /// returns its data and message. The helper's failure object returns its message with an
        /// empty array.
        /// </summary>
        internal ProjectXAccount[] GetAccount(CancellationToken token, out string error)
        {
            // Asks the server for active accounts only.
            var request = new { OnlyActiveAccounts = true };

            // Blocks until the general limiter has a free slot among its 200 per 60 seconds, and
            // takes token so the wait can be cancelled.
            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseAccount>(
                this.settings.RestEndPoint,
                "Account/search",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return [];
            }

            if (baseHttpResponse is ProjectXRestResponseAccount httpResponse)
            {
                // An absent ErrorMessage becomes an empty string, so error is empty on success.
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Accounts;
            }

            // Reached only with the helper's failure object, whose ErrorMessage holds either
            // "Cancelled" or the exception text.
            error = baseHttpResponse.ErrorMessage.ToString();
            return [];
        }

        /// <summary>
        /// LiveOnly false includes contracts that are not live. A null searchText is left out of
        /// the body by the serializer settings.
        /// </summary>
        internal ProjectXContract[] GetContracts(string searchText, CancellationToken token, out string error)
        {
            var request = new { LiveOnly = false, SearchText = searchText };

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseContracts>(
                this.settings.RestEndPoint,
                "contract/search",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return [];
            }

            if (baseHttpResponse is ProjectXRestResponseContracts httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Contracts;
            }

            error = baseHttpResponse.ErrorMessage.ToString();
            return [];
        }

        /// <summary>
        /// Looks a contract up by Id through contract/searchById, with the Id carried in a field
        /// named Name. On failure it returns a new empty ProjectXContract rather than null, so
        /// check error, not the return value.
        /// </summary>
        internal ProjectXContract GetContract(string id, CancellationToken token, out string error)
        {
            var request = new { LiveOnly = false, Name = id };

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseContract>(
                this.settings.RestEndPoint,
                "contract/searchById",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                // An empty contract, not null, so a caller cannot tell failure apart without
                // error.
                return new ProjectXContract();
            }

            if (baseHttpResponse is ProjectXRestResponseContract httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Contract;
            }

            error = baseHttpResponse.ErrorMessage.ToString();
            return new ProjectXContract();
        }

        /// <summary>
        /// Retries only when the response is null. Each attempt takes a slot from the history
        /// limiter (50 per 30 seconds) rather than the general one.
        /// </summary>
        internal ProjectXBar[] GetCandleHistory(string contractId, DateTime startTime, DateTime endTime, HistoryAggregation aggregation, CancellationToken token, out string error)
        {
            (int unit, int unitNumber) = aggregation.GetAggregationData();

            // IncludePartialBar also asks for the bar still forming. Since Limit caps the result
            // at 1000 bars, a longer range needs several calls with narrower windows.
            var request = new ProjectXHistoryRequest
            {
                ContractId = contractId,
                StartTime = startTime,
                EndTime = endTime,
                Unit = unit,
                UnitNumber = unitNumber,
                Limit = MAX_CANDLE_HISTORY_BAR_COUNT,
                IncludePartialBar = true
            };

            // Counts down from 3. The loop below sends at most three requests.
            int attempts = NUMBER_ATTEMPTS_LOAD_HISTORY;
            ProjectXRestResponseBase baseHttpResponse = null;

            // Ends early on the first non-null response, or throws when token is cancelled.
            while (attempts > 0)
            {
                // Wait for rate limiter availability (50 requests per 30 seconds for history)
                this.historyRateLimiter.Wait(token);

                // Checked after the limiter wait, so a cancellation during the wait stops the loop
                // before a request is sent.
                token.ThrowIfCancellationRequested();

                attempts--;
                // CancellationToken.None lets a request already in flight finish; cancellation is
                // honoured only between attempts.
                baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseBar>(
                    this.settings.RestEndPoint,
                    "History/retrieveBars",
                    request,
                    CancellationToken.None);
                // Any non-null result ends the loop, including the helper's failure object, whose
                // message becomes error below.
                if (baseHttpResponse != null)
                {
                    break;
                }

                // WaitOne returns true as soon as token is cancelled, and otherwise after 1000 ms;
                // cancellation then throws instead of retrying. Example: three null responses use
                // three limiter slots and three 1-second pauses, then the method returns "Invalid
                // response".
                if (token.WaitHandle.WaitOne(MAX_CANDLE_HISTORY_BAR_COUNT))
                {
                    token.ThrowIfCancellationRequested();
                }
            }

            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return [];
            }

            if (baseHttpResponse is ProjectXRestResponseBar httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Bars;
            }

            error = baseHttpResponse.ErrorMessage.ToString();
            return [];
        }

        /// <summary>
        /// Open positions for one account. It maps results like GetAccount does.
        /// </summary>
        internal ProjectXPosition[] GetOpenPositions(int accId, CancellationToken token, out string error)
        {
            var request = new { AccountId = accId };

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponsePositions>(
                this.settings.RestEndPoint,
                "Position/searchOpen",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return [];
            }

            if (baseHttpResponse is ProjectXRestResponsePositions httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Positions;
            }

            error = baseHttpResponse.ErrorMessage.ToString();
            return [];
        }

        /// <summary>
        /// A null request returns null without using a rate-limit slot. A plain failure object from
        /// the helper has its code, message and flag copied into a ProjectXRestResponsePlaceOrder,
        /// so callers always get that type. The result is null only for a null request or a null
        /// deserialisation result.
        /// </summary>
        internal ProjectXRestResponsePlaceOrder PlaceOrder(ProjectXPlaceOrderRequest request, CancellationToken token)
        {
            if (request == null)
                return null;

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponsePlaceOrder>(
                this.settings.RestEndPoint,
                "Order/place",
                request,
                token);

            // A parsed order response is returned as it is, including one whose Success is false.
            if (baseHttpResponse is ProjectXRestResponsePlaceOrder result)
                return result;

            if (baseHttpResponse != null)
            {
                return new ProjectXRestResponsePlaceOrder()
                {
                    ErrorCode = baseHttpResponse.ErrorCode,
                    ErrorMessage = baseHttpResponse.ErrorMessage,
                    Success = baseHttpResponse.Success
                };
            }

            return null;
        }

        /// <summary>
        /// Returns the raw response. The base type is both the parse target and the failure type,
        /// so the result is null only for a null request or a null deserialisation result.
        /// </summary>
        internal ProjectXRestResponseBase ModifyOrder(ProjectXModifyOrderRequest request, CancellationToken token)
        {
            if (request == null)
                return null;

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseBase>(
                this.settings.RestEndPoint,
                "Order/modify",
                request,
                token);

            return baseHttpResponse;
        }

        /// <summary>
        /// Same contract as ModifyOrder: nothing is sent and no slot is used for a null request.
        /// </summary>
        internal ProjectXRestResponseBase CancelOrder(ProjectXCancelOrderRequest request, CancellationToken token)
        {
            if (request == null)
                return null;

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseBase>(
                this.settings.RestEndPoint,
                "Order/cancel",
                request,
                token);

            return baseHttpResponse;
        }

        /// <summary>
        /// Posts to Position/partialCloseContract. The request object decides how much is closed.
        /// </summary>
        internal ProjectXRestResponseBase ClosePosition(ProjectXClosePositionRequest request, CancellationToken token)
        {
            if (request == null)
                return null;

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseBase>(
                this.settings.RestEndPoint,
                "Position/partialCloseContract",
                request,
                token);

            return baseHttpResponse;
        }

        /// <summary>
        /// Working orders for one account. It maps results like GetAccount does.
        /// </summary>
        internal ProjectXOrder[] GetOpenOrders(int accId, CancellationToken token, out string error)
        {
            var request = new { AccountId = accId };

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseOrders>(
                this.settings.RestEndPoint,
                "Order/searchOpen",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return [];
            }

            if (baseHttpResponse is ProjectXRestResponseOrders httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Orders;
            }

            error = baseHttpResponse.ErrorMessage.ToString();
            return [];
        }

        /// <summary>
        /// Orders in the given time range for one account. The same request shape is used by
        /// GetTrades.
        /// </summary>
        internal ProjectXOrder[] GetOrdersHistory(int accountId, DateTime startTime, DateTime endTime, CancellationToken token, out string error)
        {
            var request = new ProjectXHistoryOrderRequest { AccountId = accountId, StartTimestamp = startTime, EndTimestamp = endTime };

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseOrders>(
                this.settings.RestEndPoint,
                "Order/search",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return [];
            }

            if (baseHttpResponse is ProjectXRestResponseOrders httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Orders;
            }

            error = baseHttpResponse.ErrorMessage.ToString();
            return [];
        }

        /// <summary>
        /// Trades in the given time range for one account, sent to Trade/search.
        /// </summary>
        internal ProjectXTrade[] GetTrades(int accountId, DateTime startTime, DateTime endTime, CancellationToken token, out string error)
        {
            var request = new ProjectXHistoryOrderRequest { AccountId = accountId, StartTimestamp = startTime, EndTimestamp = endTime };

            this.generalRateLimiter.Wait(token);

            ProjectXRestResponseBase baseHttpResponse = this.SendPrivatePostRequest<ProjectXRestResponseTrade>(
                this.settings.RestEndPoint,
                "Trade/search",
                request,
                token);
            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return [];
            }

            if (baseHttpResponse is ProjectXRestResponseTrade httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                return httpResponse.Trades;
            }

            error = baseHttpResponse.ErrorMessage.ToString();
            return [];
        }

        /// <summary>
        /// Blocking health check against Status/ping with no session headers. It returns true only
        /// for a success status whose body is exactly "pong"; any exception counts as failure.
        /// </summary>
        internal bool SendPong()
        {
            bool isOk = false;
            try
            {
                // A new client for each ping, so nothing carries over between ticks.
                using (var client = new HttpClient())
                {
                    HttpResponseMessage response = client.GetAsync(this.settings.RestEndPoint + "Status/ping").GetAwaiter().GetResult();
                    if (response.IsSuccessStatusCode)
                    {
                        // An exact, case-sensitive comparison, so any other body counts as
                        // failure.
                        if (response.Content.ReadAsStringAsync().GetAwaiter().GetResult() == PONG_RESPONSE)
                        {
                            isOk = true;
                        }
                    }
                }
            }
            catch (Exception)
            {
                // pass
            }
            // False unless the full check above passed.
            return isOk;
        }

        #region RTD

        /// <summary>
        /// Each public pair below maps one subscribe type onto Subscribe or Unsubscribe.
        /// </summary>
        public void SubscribeQuote(ProjectXContract contract)
        {
            this.Subscribe(contract, ProjectXSubscribeType.Quote);
        }

        public void UnsubscribeQuote(ProjectXContract contract)
        {
            this.Unsubscribe(contract, ProjectXSubscribeType.Quote);
        }

        public void SubscribeLevel2(ProjectXContract contract)
        {
            this.Subscribe(contract, ProjectXSubscribeType.Level2);
        }

        public void UnsubscribeLevel2(ProjectXContract contract)
        {
            this.Unsubscribe(contract, ProjectXSubscribeType.Level2);
        }

        public void SubscribeLast(ProjectXContract contract)
        {
            this.Subscribe(contract, ProjectXSubscribeType.Last);
        }

        public void UnsubscribeLast(ProjectXContract contract)
        {
            this.Unsubscribe(contract, ProjectXSubscribeType.Last);
        }

        /// <summary>
        /// Records the contract and the type, then asks the market hub for that stream. Subscribing
        /// the same type twice adds nothing to the set, but the hub request is sent again.
        /// </summary>
        private void Subscribe(ProjectXContract contract, ProjectXSubscribeType subscribeType)
        {
            // TryAdd keeps the first subscriber if another thread added one between the check and
            // the add.
            if (!this.subscribers.ContainsKey(contract.Id))
            {
                this.subscribers.TryAdd(contract.Id, new ProjectXRTDSubscriber(contract));
            }

            // GetOrAdd yields one shared set per contract, and the lock guards the non-thread-safe
            // Add.
            var types = this.subscribedTypes.GetOrAdd(contract.Id, _ => new HashSet<ProjectXSubscribeType>());
            lock (types)
                types.Add(subscribeType);

            // InvokeAsync is not awaited, so the method returns before the hub call completes.
            switch (subscribeType)
            {
                case ProjectXSubscribeType.Quote:
                    this.hubMarketDataConnection.InvokeAsync("SubscribeContractQuotes", contract.Id);
                    break;
                case ProjectXSubscribeType.Last:
                    this.hubMarketDataConnection.InvokeAsync("SubscribeContractTrades", contract.Id);
                    break;
                case ProjectXSubscribeType.Level2:
                    this.hubMarketDataConnection.InvokeAsync("SubscribeContractMarketDepth", contract.Id);
                    break;
            }
        }

        /// <summary>
        /// Removes one type, and drops the contract's entries once its set is empty, so later hub
        /// messages for it are ignored.
        /// </summary>
        private void Unsubscribe(ProjectXContract contract, ProjectXSubscribeType subscribeType)
        {
            // The contract entry is dropped only once no subscribe type remains for it.
            if (!this.subscribers.ContainsKey(contract.Id))
                return;

            // If no set exists, GetOrAdd creates an empty one. After the removal it is still
            // empty, so both entries are dropped below.
            var types = this.subscribedTypes.GetOrAdd(contract.Id, _ => new HashSet<ProjectXSubscribeType>());
            bool removeEntry;
            lock (types)
            {
                types.Remove(subscribeType);
                removeEntry = types.Count == 0;
            }

            // Example: with Quote and Last subscribed, removing Quote leaves Last, so the entries
            // stay. Removing Last next empties the set and drops both.
            if (removeEntry)
            {
                this.subscribers.TryRemove(contract.Id, out _);
                this.subscribedTypes.TryRemove(contract.Id, out _);
            }

            // The hub unsubscribe for this type is sent whether or not other types keep the
            // contract entry.
            switch (subscribeType)
            {
                case ProjectXSubscribeType.Quote:
                    this.hubMarketDataConnection.InvokeAsync("UnsubscribeContractQuotes", contract.Id);
                    break;
                case ProjectXSubscribeType.Last:
                    this.hubMarketDataConnection.InvokeAsync("UnsubscribeContractTrades", contract.Id);
                    break;
                case ProjectXSubscribeType.Level2:
                    this.hubMarketDataConnection.InvokeAsync("UnsubscribeContractMarketDepth", contract.Id);
                    break;
            }
        }

        /// <summary>
        /// Records the account once for Resubscribe, then subscribes its orders, positions and
        /// trades. Calling it again sends the three hub requests again.
        /// </summary>
        public void SubscribeUserData(int accountId)
        {
            if (!this.subscribedAccounts.Contains(accountId))
                this.subscribedAccounts.Add(accountId);

            this.SubscribeUserOrders(accountId);
            this.SubscribeUserPositions(accountId);
            this.SubscribeUserTrades(accountId);
        }

        /// <summary>
        /// Sends the three hub unsubscribes but leaves the account in subscribedAccounts, which
        /// Resubscribe relies on when it calls this method.
        /// </summary>
        public void UnsubscribeUserData(int accountId)
        {
            this.UnsubscribeUserOrders(accountId);
            this.UnsubscribeUserPositions(accountId);
            this.UnsubscribeUserTrades(accountId);
        }

        /// <summary>
        /// Subscribes to account updates for the whole session, with no account Id.
        /// </summary>
        public void SubscribeAccounts()
        {
            this.hubUserDataConnection.InvokeAsync("SubscribeAccounts");
        }

        public void UnsubscribeAccounts()
        {
            this.hubUserDataConnection.InvokeAsync("UnsubscribeAccounts");
        }

        private void SubscribeUserOrders(int accountId)
        {
            this.hubUserDataConnection.InvokeAsync("SubscribeOrders", accountId);
        }

        private void UnsubscribeUserOrders(int accountId)
        {
            this.hubUserDataConnection.InvokeAsync("UnsubscribeOrders", accountId);
        }

        private void SubscribeUserPositions(int accountId)
        {
            this.hubUserDataConnection.InvokeAsync("SubscribePositions", accountId);
        }

        private void UnsubscribeUserPositions(int accountId)
        {
            this.hubUserDataConnection.InvokeAsync("UnsubscribePositions", accountId);
        }

        private void SubscribeUserTrades(int accountId)
        {
            this.hubUserDataConnection.InvokeAsync("SubscribeTrades", accountId);
        }

        private void UnsubscribeUserTrades(int accountId)
        {
            this.hubUserDataConnection.InvokeAsync("UnsubscribeTrades", accountId);
        }

        /// <summary>
        /// Turns one depth message into a ProjectXOrderBook and raises it as a snapshot the first
        /// time for the contract, and as an update after that. Best-price entries also write
        /// zero-size entries at the previous best price, using BestAsk, BestBid and
        /// IsLevel2Supported kept on the subscriber.
        /// </summary>
        public void On_MarketDepth(string contractId, List<ProjectXGatewayDepthData> data)
        {
            if (!this.subscribers.TryGetValue(contractId, out var subscriber))
                return;

            // A message made of a single Reset entry produces no book event. Reset entries inside
            // a longer list match no case below and are skipped.
            if (data.Count == 1 && data[0].Type == GatewayDepthType.Reset)
                return;

            ProjectXOrderBook orderBook = new ProjectXOrderBook();
            foreach (var depthData in data)
            {
                // Null entries are skipped.
                if (depthData == null)
                    continue;

                // Price and volume are converted to double, and Time is the entry's timestamp in
                // UTC.
                var item = new ProjectXOrderBookItem { Price = (double)depthData.Price, Size = (double)depthData.Volume, Time = depthData.Timestamp.UtcDateTime };

                switch (depthData.Type)
                {
                    // The first Ask after a best-ask update adds a zero-size entry at the
                    // remembered best ask and sets the flag, so later Ask entries skip that step.
                    // Example: BestAsk is 100.5 and an Ask arrives at 100.75, giving asks [100.5
                    // size 0, 100.75].
                    case GatewayDepthType.Ask:
                        // No size
                        if (!subscriber.IsLevel2Supported && subscriber.BestAsk > 0)
                        {
                            orderBook.Asks.Add(new ProjectXOrderBookItem { Price = subscriber.BestAsk, Size = 0, Time = depthData.Timestamp.UtcDateTime });
                            subscriber.IsLevel2Supported = true;
                        }

                        orderBook.Asks.Add(item);
                        break;

                    // Every best-ask update writes a zero-size entry at the previous best ask,
                    // stores the new one and clears the flag. Example: 100.25 then 100.5 gives
                    // asks [100.25 size 0, 100.5 with its size].
                    case GatewayDepthType.BestAsk:
                        if (subscriber.BestAsk > 0)
                        {
                            orderBook.Asks.Add(new ProjectXOrderBookItem { Price = subscriber.BestAsk, Size = 0, Time = depthData.Timestamp.UtcDateTime });
                        }

                        // Size of BestAsk
                        orderBook.Asks.Add(item);
                        subscriber.BestAsk = item.Price;
                        if (subscriber.IsLevel2Supported)
                        {
                            subscriber.IsLevel2Supported = false;
                        }
                        break;

                    // Same rule as the Ask case, using BestBid.
                    case GatewayDepthType.Bid:
                        // No size
                        if (!subscriber.IsLevel2Supported && subscriber.BestBid > 0)
                        {
                            orderBook.Bids.Add(new ProjectXOrderBookItem { Price = subscriber.BestBid, Size = 0, Time = depthData.Timestamp.UtcDateTime });
                            subscriber.IsLevel2Supported = true;
                        }

                        orderBook.Bids.Add(item);
                        break;

                    // Same rule as the BestAsk case, using BestBid.
                    case GatewayDepthType.BestBid:
                        if (subscriber.BestBid > 0)
                        {
                            orderBook.Bids.Add(new ProjectXOrderBookItem { Price = subscriber.BestBid, Size = 0, Time = depthData.Timestamp.UtcDateTime });
                        }

                        // Size of BestBid
                        orderBook.Bids.Add(item);
                        subscriber.BestBid = item.Price;
                        if (subscriber.IsLevel2Supported)
                        {
                            subscriber.IsLevel2Supported = false;
                        }
                        break;
                }
            }

            // The snapshot is raised even when every entry was skipped, which leaves the book
            // empty.
            if (!subscriber.IsOrderBookCreated)
            {
                this.OnNewOrderBookSnapshot?.Invoke(subscriber.Contract, orderBook);
                subscriber.IsOrderBookCreated = true;
            }
            else
            {
                this.OnNewOrderBookUpdate?.Invoke(subscriber.Contract, orderBook);
            }
        }

        /// <summary>
        /// Raises OnNewLast once per trade in the list, in message order, with the trade's side
        /// taken from its Type.
        /// </summary>
        public void On_Trade(string contractId, List<ProjectXGatewayTradeData> data)
        {
            if (!this.subscribers.TryGetValue(contractId, out var subscriber))
                return;

            foreach (ProjectXGatewayTradeData newData in data)
            {
                ProjectXLastItem item = new ProjectXLastItem()
                {
                    Price = (double)newData.Price,
                    Size = (double)newData.Volume,
                    Side = newData.Type,
                    Time = newData.Timestamp.UtcDateTime,
                };
                this.OnNewLast?.Invoke(subscriber.Contract, item);
            }
        }

        /// <summary>
        /// Raises OnNewDayBar for every quote message, and OnNewQuote only when the subscriber
        /// reports that bid or ask changed. A missing timestamp falls back to the current UTC time.
        /// </summary>
        public void On_Quote(string contractId, ProjectXGatewayQuoteData data)
        {
            if (!this.subscribers.TryGetValue(contractId, out var subscriber))
                return;

            var dayBarItem = new ProjectXDayBarItem()
            {
                Ask = data.BestAsk,
                Bid = data.BestBid,
                Change = data.Change,
                ChangePercent = data.ChangePercent,
                Open = data.Open,
                High = data.High,
                Low = data.Low,
                Volume = data.Volume,
                Time = data.Timestamp.HasValue ? data.Timestamp.Value.UtcDateTime : DateTime.UtcNow,
            };

            // Update the quote item with the latest bid/ask
            double? bid = data.BestBid.HasValue ? (double)data.BestBid.Value : null;
            double? ask = data.BestAsk.HasValue ? (double)data.BestAsk.Value : null;
            // The same fallback as the day bar, so both events share the timestamp.
            var quoteDateTime = data.Timestamp.HasValue ? data.Timestamp.Value.UtcDateTime : DateTime.UtcNow;

            // Raised before the quote check, so a message that changes no price still updates the
            // day bar.
            this.OnNewDayBar?.Invoke(subscriber.Contract, dayBarItem);

            // Only trigger quote event if quote was updated
            if (subscriber.TryUpdateQuoteItem(ask, bid, quoteDateTime, out var updatedQuote))
            {
                this.OnNewQuote?.Invoke(subscriber.Contract, updatedQuote);
            }
        }

        /// <summary>
        /// Passes the account payload straight through; the response's Action is ignored.
        /// </summary>
        private void On_UserAccount(ProjectXUserRTDResponse<ProjectXAccount> response)
        {
            this.OnAccountsUpdated?.Invoke(response.Data);
        }

        /// <summary>
        /// Passes the order payload straight through; the response's Action is ignored.
        /// </summary>
        private void On_UserOrder(ProjectXUserRTDResponse<ProjectXOrder> response)
        {
            this.OnOrdersUpdated?.Invoke(response.Data);
        }

        /// <summary>
        /// Only the Deleted action sets the flag; every other action passes false.
        /// </summary>
        private void On_UserPosition(ProjectXUserRTDResponse<ProjectXPosition> response)
        {
            bool isDeleted = false;
            if (response.Action == ProjectXUserRTDResponseAction.Deleted)
                isDeleted = true;

            this.OnPositionsUpdated?.Invoke(response.Data, isDeleted);
        }

        /// <summary>
        /// Raises OnTradesUpdated for every action except Updated, so created and deleted trade
        /// messages pass through. Repeated deliveries of the same trade are not filtered out.
        /// </summary>
        private void On_UserTrade(ProjectXUserRTDResponse<ProjectXTrade> response)
        {
            // Trade info cannot be updated
            // After successful order completion, new trade info will be received.
            // However, sometimes multiple received of the same trade.
            if (response.Action != ProjectXUserRTDResponseAction.Updated)
                this.OnTradesUpdated?.Invoke(response.Data);
        }

        /// <summary>
        /// The username argument is ignored.
        /// </summary>
        private void On_UserLogout(string obj)
        {
            this.OnUserDisconnect?.Invoke();
        }

        #endregion RTD

        #region Request

        /// <summary>
        /// Sends the request with the session token and device headers. The body is serialised to
        /// JSON with null-valued properties left out.
        /// </summary>
        private ProjectXRestResponseBase SendPrivatePostRequest<T>(string host, string endpoint, object body, CancellationToken token)
            where T : ProjectXRestResponseBase
        {
            return this.SendRestRequest<T>(() =>
            {
                var json = Newtonsoft.Json.JsonConvert.SerializeObject(body, new JsonSerializerSettings() { NullValueHandling = NullValueHandling.Ignore });

                // A new client for each request, carrying the token current at this moment.
                using (HttpClient client = this.CreatePrivateHttpClient())
                {
                    return client.PostAsync(host + endpoint, content: new StringContent(json, Encoding.UTF8, "application/json"), token).GetAwaiter().GetResult();
                }
            }, token);
        }

        /// <summary>
        /// The same as the private sender but with a bare client, used only for login.
        /// </summary>
        private ProjectXRestResponseBase SendPublicPostRequest<T>(string host, string endpoint, object body, CancellationToken token)
            where T : ProjectXRestResponseBase
        {
            return this.SendRestRequest<T>(() =>
            {
                var json = Newtonsoft.Json.JsonConvert.SerializeObject(body, new JsonSerializerSettings() { NullValueHandling = NullValueHandling.Ignore });

                using (HttpClient client = new HttpClient())
                {
                    return client.PostAsync(host + endpoint, content: new StringContent(json, Encoding.UTF8, "application/json"), token).GetAwaiter().GetResult();
                }
            }, token);
        }

        #endregion Request

        #region Support

        /// <summary>
        /// Runs the HTTP call and parses its body into T whatever the status code. Any exception
        /// returns a base failure object instead: "Cancelled" when token is cancelled, otherwise
        /// the exception text, logged first.
        /// </summary>
        protected ProjectXRestResponseBase SendRestRequest<T>(Func<HttpResponseMessage> getResponseHandler, CancellationToken token)
            where T : ProjectXRestResponseBase
        {
            try
            {
                // getResponseHandler performs the HTTP call; this method only parses its response.
                HttpResponseMessage responseHandler = getResponseHandler?.Invoke();

                using (Stream stream = responseHandler.Content.ReadAsStreamAsync().Result)
                using (StreamReader reader = new StreamReader(stream))
                using (JsonTextReader textReader = new JsonTextReader(reader))
                {
                    // A null result from Deserialize is passed through, and callers report it as
                    // "Invalid response".
                    return this.jsonSerializer.Deserialize<T>(textReader);
                }
            }
            catch (Exception exception)
            {
                // With a cancelled token, any exception becomes a "Cancelled" failure and is not
                // logged.
                if (token.IsCancellationRequested)
                {
                    return new ProjectXRestResponseBase()
                    {
                        Success = false,
                        ErrorMessage = "Cancelled"
                    };
                }

                Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, "ProjectX");

                // Unless T is the base type, this object is not a T, and callers rely on that to
                // tell a failed send from a parsed reply.
                return new ProjectXRestResponseBase()
                {
                    Success = false,
                    ErrorMessage = exception.Message
                };
            }
        }

        /// <summary>
        /// Builds the client used for all authenticated calls. The accept, device, app type, app
        /// version and bearer headers are set on each new client.
        /// </summary>
        private HttpClient CreatePrivateHttpClient()
        {
            var httpClient = new HttpClient();
            httpClient.DefaultRequestHeaders.Add("accept", "text/plain");
            httpClient.DefaultRequestHeaders.Add("X-Device-Id", this.hashedDeviceId);
            httpClient.DefaultRequestHeaders.Add("X-App-Type", APP_TYPE);
            httpClient.DefaultRequestHeaders.Add("X-App-Version", this.appVersion);
            // Reads sessionToken at creation time, so a token replaced later is used by every
            // client created afterwards.
            httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", this.sessionToken);
            return httpClient;
        }

        /// <summary>
        /// Upper-cases the username and device Id and joins them with colons, followed by a key
        /// assembled from the holder arrays; the SHA-256 of that string is returned as Base64.
        /// Example: user "user1" and device "d1" give "USER1:D1:" followed by the key, hashed to 44
        /// characters.
        /// </summary>
        private string GenerateVerifyKey()
        {
            string uppercaseUserId = username.ToUpperInvariant();
            string uppercaseDeviceId = deviceId.ToUpperInvariant();

            // Each numeric element of the five holder arrays becomes a char, and the five strings
            // are joined with no separator.
            string obfuscatedVerifyKey = String.Join("", [
                new string(ProjectXSecretHolder.FIRST_PART_SECRET_KEY.Select(i => (char)i).ToArray()),
                new string(ProjectXSecretHolder.SECOND_PART_SECRET_KEY.Select(i => (char)i).ToArray()),
                new string(ProjectXSecretHolder.THIRD_PART_SECRET_KEY.Select(i => (char)i).ToArray()),
                new string(ProjectXSecretHolder.FOURTH_PART_SECRET_KEY.Select(i => (char)i).ToArray()),
                new string(ProjectXSecretHolder.FIFTH_PART_SECRET_KEY.Select(i => (char)i).ToArray()),
            ]);
            string combinedString = String.Join(":", [
                uppercaseUserId,
                uppercaseDeviceId,
                obfuscatedVerifyKey
            ]);
            return Convert.ToBase64String(SHA256.HashData(Encoding.UTF8.GetBytes(combinedString)));
        }

        /// <summary>
        /// Posts to Auth/validate with the current bearer token and returns the NewToken from the
        /// reply. A failure returns an empty string with the error text.
        /// </summary>
        private string ValidateSession(out string error)
        {
            ProjectXRestResponseBase baseHttpResponse = this.SendRestRequest<ProjectXRestResponseValidate>(() =>
            {
                using (HttpClient client = this.CreatePrivateHttpClient())
                {
                    // No body is posted; the bearer header alone identifies the session.
                    return client.PostAsync(this.settings.RestEndPoint + "Auth/validate", content: null).GetAwaiter().GetResult();
                }
            }, CancellationToken.None);

            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return string.Empty;
            }

            if (baseHttpResponse is ProjectXRestResponseValidate httpResponse)
            {
                error = httpResponse.ErrorMessage != null ? httpResponse.ErrorMessage.ToString() : string.Empty;
                // Returns the new token without writing it to sessionToken.
                return httpResponse.NewToken;
            }

            error = baseHttpResponse.ErrorMessage != null ? baseHttpResponse.ErrorMessage.ToString() : string.Empty;
            return string.Empty;
        }

        /// <summary>
        /// Posts to Auth/logout and reports only the error text. It is called from Disconnect
        /// before the hubs are stopped.
        /// </summary>
        private void LogOutSession(out string error)
        {
            // CancellationToken.None keeps logout from being cancelled while it waits for a
            // rate-limit slot.
            this.generalRateLimiter.Wait(CancellationToken.None);

            ProjectXRestResponseBase baseHttpResponse = this.SendRestRequest<ProjectXRestResponseBase>(() =>
            {
                using (HttpClient client = this.CreatePrivateHttpClient())
                {
                    return client.PostAsync(this.settings.RestEndPoint + "Auth/logout", content: null).GetAwaiter().GetResult();
                }
            }, CancellationToken.None);

            if (baseHttpResponse == null)
            {
                error = "Invalid response";
                return;
            }

            error = baseHttpResponse.ErrorMessage != null ? baseHttpResponse.ErrorMessage.ToString() : string.Empty;
        }

        /// <summary>
        /// Runs on a thread-pool thread each time the session period elapses.
        /// </summary>
        private void SessionTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            this.OnShutdownSignal?.Invoke();
        }

        /// <summary>
        /// Method invoked when a connection is reconnected and should be rebuilded all events
        /// </summary>
        /// <param name="connectionName"></param>
        private void RTDConnectionReconnected(string connectionName)
        {
            // Remove drops every handler for that method name, while On adds a handler rather than
            // replacing one. Removing first keeps each message from being handled twice after
            // re-registration.
            if (connectionName == MARKET_DATA_RTD_CONNECTION_NAME)
            {
                this.hubMarketDataConnection.Remove("GatewayDepth");
                this.hubMarketDataConnection.Remove("GatewayQuote");
                this.hubMarketDataConnection.Remove("GatewayTrade");
            }
            else
            {
                this.hubUserDataConnection.Remove("GatewayUserAccount");
                this.hubUserDataConnection.Remove("GatewayUserOrder");
                this.hubUserDataConnection.Remove("GatewayUserPosition");
                this.hubUserDataConnection.Remove("GatewayUserTrade");
                this.hubUserDataConnection.Remove("GatewayLogout");
            }

            // Replays the recorded subscriptions, then attaches the handlers again.
            this.Resubscribe(connectionName);
            this.SetupRTDEvents(connectionName);
            Core.Instance.Loggers.Log("ProjectX: RTD reconnected");
        }

        /// <summary>
        /// Attaches message handlers to the hub named by connectionName. Each call adds one handler
        /// per method, so call it only once per hub unless the handlers were removed first.
        /// </summary>
        private void SetupRTDEvents(string connectionName)
        {
            if (connectionName == MARKET_DATA_RTD_CONNECTION_NAME)
            {
                // The parameter types must match what the server sends for each method, or the
                // message cannot be bound.
                this.hubMarketDataConnection.On("GatewayDepth", (string contractId, List<ProjectXGatewayDepthData> data) => On_MarketDepth(contractId, data));
                this.hubMarketDataConnection.On("GatewayQuote", (string contractId, ProjectXGatewayQuoteData data) => On_Quote(contractId, data));
                this.hubMarketDataConnection.On("GatewayTrade", (string contractId, List<ProjectXGatewayTradeData> data) => On_Trade(contractId, data));
            }
            else
            {
                this.hubUserDataConnection.On("GatewayUserAccount", (ProjectXUserRTDResponse<ProjectXAccount> response) => On_UserAccount(response));
                this.hubUserDataConnection.On("GatewayUserOrder", (ProjectXUserRTDResponse<ProjectXOrder> response) => On_UserOrder(response));
                this.hubUserDataConnection.On("GatewayUserPosition", (ProjectXUserRTDResponse<ProjectXPosition> response) => On_UserPosition(response));
                this.hubUserDataConnection.On("GatewayUserTrade", (ProjectXUserRTDResponse<ProjectXTrade> response) => On_UserTrade(response));
                // The logout handler takes a single string argument.
                this.hubUserDataConnection.On("GatewayLogout", (string username) => On_UserLogout(username));
            }
        }

        /// <summary>
        /// Sends an unsubscribe then a subscribe for every recorded contract or account, so
        /// server-side state matches what this client holds.
        /// </summary>
        private void Resubscribe(string connectionName)
        {
            if (connectionName == MARKET_DATA_RTD_CONNECTION_NAME)
            {
                // All three market-data types are resent for every contract in subscribers,
                // whatever subscribedTypes holds for it.
                foreach (KeyValuePair<string, ProjectXRTDSubscriber> item in this.subscribers)
                {
                    this.hubMarketDataConnection.InvokeAsync("UnsubscribeContractQuotes", item.Key);
                    this.hubMarketDataConnection.InvokeAsync("SubscribeContractQuotes", item.Key);
                    this.hubMarketDataConnection.InvokeAsync("UnsubscribeContractTrades", item.Key);
                    this.hubMarketDataConnection.InvokeAsync("SubscribeContractTrades", item.Key);
                    this.hubMarketDataConnection.InvokeAsync("UnsubscribeContractMarketDepth", item.Key);
                    this.hubMarketDataConnection.InvokeAsync("SubscribeContractMarketDepth", item.Key);
                }
            }
            else
            {
                // UnsubscribeUserData leaves subscribedAccounts unchanged, so this loop does not
                // modify the list it is iterating over.
                foreach (int accId in this.subscribedAccounts)
                {
                    this.UnsubscribeUserData(accId);
                    this.SubscribeUserOrders(accId);
                    this.SubscribeUserPositions(accId);
                    this.SubscribeUserTrades(accId);
                }

                // Account updates are not tied to an Id, so they are renewed once after the
                // per-account loop.
                this.UnsubscribeAccounts();
                this.SubscribeAccounts();
            }
        }

        /// <summary>
        /// Runs every 5 seconds on a thread-pool thread. A successful ping updates RoundTripTime,
        /// and a failed one raises OnShutdownSignal.
        /// </summary>
        private void PingPongTimerHandler(object sender, ElapsedEventArgs e)
        {
            // Measure round trip time (RTT)
            var sw = System.Diagnostics.Stopwatch.StartNew();
            // Blocks this timer thread for the whole HTTP call, so the measured time includes
            // creating the client and reading the body.
            bool pongReceived = this.SendPong();
            sw.Stop();

            // Example: a ping that returns "pong" after 80 ms sets RoundTripTime to about 80 ms.
            // Any other result raises the shutdown signal instead.
            if (pongReceived)
            {
                // Update RTT
                this.RoundTripTime = sw.Elapsed;
            }
            else
            {
                // Pong not received - trigger connection lost
                this.OnShutdownSignal?.Invoke();
            }
        }

        #endregion Support
    }
}
