// Stand-in for the ForexConnect .NET API (fxcore2): the transport, the session and its events. A session logs in to
// the in-process server (ForexConnectServer, O2GTransport.Server) with one of its users: the session reports
// Connecting, then Connected with login rules and a request factory; a wrong user or password is refused (LoginFailed,
// then Disconnected). Requests go to the server; their answers and the table updates come as events on a thread of
// their own, in order. Requests sent while not connected fail through RequestFailed.
namespace fxcore2
{
    public static class O2GTransport
    {
        /// <summary>The application id sent with each login.</summary>
        public static string ApplicationID { get; set; }

        /// <summary>The server the sessions created from now on log in to.</summary>
        public static ForexConnectServer Server { get; set; } = new();

        public static O2GSession createSession() => new(Server);
    }

    public class SessionStatusEventArgs : EventArgs
    {
        public SessionStatusEventArgs(O2GSessionStatusCode status) => SessionStatus = status;
        public O2GSessionStatusCode SessionStatus { get; }
    }

    public class LoginFailedEventArgs : EventArgs
    {
        public LoginFailedEventArgs(string error) => Error = error;
        public string Error { get; }
    }

    public class RequestCompletedEventArgs : EventArgs
    {
        public RequestCompletedEventArgs(string requestId, O2GResponse response) { RequestID = requestId; Response = response; }
        public string RequestID { get; }
        public O2GResponse Response { get; }
    }

    public class RequestFailedEventArgs : EventArgs
    {
        public RequestFailedEventArgs(string requestId, string error) { RequestID = requestId; Error = error; }
        public string RequestID { get; }
        public string Error { get; }
    }

    public class TablesUpdatesEventArgs : EventArgs
    {
        public TablesUpdatesEventArgs(O2GResponse response) => Response = response;
        public O2GResponse Response { get; }
    }

    public class O2GSession : IDisposable
    {
        private readonly ForexConnectServer server;
        private readonly O2GResponseReaderFactory readerFactory = new();
        private O2GSessionStatusCode status = O2GSessionStatusCode.Disconnected;
        private O2GLoginRules loginRules;
        private O2GRequestFactory requestFactory;
        private Task events = Task.CompletedTask;

        internal O2GSession(ForexConnectServer server) => this.server = server;

        public event EventHandler<SessionStatusEventArgs> SessionStatusChanged;
        public event EventHandler<LoginFailedEventArgs> LoginFailed;
        public event EventHandler<RequestCompletedEventArgs> RequestCompleted;
        public event EventHandler<RequestFailedEventArgs> RequestFailed;
        public event EventHandler<TablesUpdatesEventArgs> TablesUpdates;

        public O2GSessionStatusCode getSessionStatus() => status;

        /// <summary>The login rules come with a login; null without one.</summary>
        public O2GLoginRules getLoginRules() => loginRules;

        /// <summary>Requests are made for a logged-in session; null without one.</summary>
        public O2GRequestFactory getRequestFactory() => requestFactory;

        public O2GResponseReaderFactory getResponseReaderFactory() => readerFactory;

        /// <summary>Logs in to the in-process server; the address and station are not used (no other server is here).</summary>
        public void login(string user, string password, string url, string connection)
        {
            if (status != O2GSessionStatusCode.Disconnected)
                throw new InvalidOperationException("The session is already " + status);
            SetStatus(O2GSessionStatusCode.Connecting);
            if (!server.LogIn(this, user, password))
            {
                LoginFailed?.Invoke(this, new LoginFailedEventArgs("Wrong user name or password"));
                SetStatus(O2GSessionStatusCode.Disconnected);
                return;
            }
            loginRules = new O2GLoginRules(server.SystemProperties);
            requestFactory = new O2GRequestFactory(server.Timeframes);
            SetStatus(O2GSessionStatusCode.Connected);
        }

        public void logout()
        {
            if (status == O2GSessionStatusCode.Disconnected)
                return;
            SetStatus(O2GSessionStatusCode.Disconnecting);
            server.LogOut(this);
            (loginRules, requestFactory) = (null, null);
            SetStatus(O2GSessionStatusCode.Disconnected);
        }

        /// <summary>Sends a request to the server; without a logged-in session it fails through RequestFailed.</summary>
        public void sendRequest(O2GRequest request)
        {
            if (request == null)
                throw new ArgumentNullException(nameof(request));
            if (status != O2GSessionStatusCode.Connected)
                Failed(request.RequestID, "The session is not connected");
            else
                server.Handle(this, request);
        }

        public void Dispose() => logout();

        internal void Completed(string requestId, O2GResponse response) => Raise(() => RequestCompleted?.Invoke(this, new RequestCompletedEventArgs(requestId, response)));

        internal void Failed(string requestId, string error) => Raise(() => RequestFailed?.Invoke(this, new RequestFailedEventArgs(requestId, error)));

        internal void Updated(O2GResponse updates) => Raise(() => TablesUpdates?.Invoke(this, new TablesUpdatesEventArgs(updates)));

        private void Raise(Action action)
        {
            lock (readerFactory)
                events = events.ContinueWith(_ => action(), TaskScheduler.Default);
        }

        private void SetStatus(O2GSessionStatusCode value)
        {
            status = value;
            SessionStatusChanged?.Invoke(this, new SessionStatusEventArgs(value));
        }
    }

    /// <summary>What the server sends with a login: its system properties and trading settings. No table comes with it
    /// here: each is refreshed by request.</summary>
    public class O2GLoginRules
    {
        private readonly O2GResponse systemProperties = new(O2GResponseType.SystemProperties);
        private readonly O2GTradingSettingsProvider tradingSettings = new();
        private readonly O2GPermissionChecker permissionChecker = new();

        internal O2GLoginRules(IDictionary<string, string> properties)
        {
            foreach (var property in properties)
                systemProperties.Properties[property.Key] = property.Value;
        }

        public bool isTableLoadedByDefault(O2GTableType type) => false;

        public O2GResponse getTableRefreshResponse(O2GTableType type) => null;

        public O2GResponse getSystemPropertiesResponse() => systemProperties;

        public O2GTradingSettingsProvider getTradingSettingsProvider() => tradingSettings;

        public O2GPermissionChecker getPermissionChecker() => permissionChecker;
    }

    /// <summary>Per-instrument trading limits of an account.</summary>
    public class O2GTradingSettingsProvider
    {
        public int getBaseUnitSize(string instrument, O2GAccountRow account) => account.BaseUnitSize;
        public int getMinQuantity(string instrument, O2GAccountRow account) => account.BaseUnitSize;
        public int getMaxQuantity(string instrument, O2GAccountRow account) => account.AmountLimit;
    }

    /// <summary>Which operations the login allows (no member is called).</summary>
    public class O2GPermissionChecker
    {
    }
}
