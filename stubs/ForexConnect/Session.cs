// Stand-in for the ForexConnect .NET API (fxcore2): the transport, the session and its events. The broker's trading
// server is not here, so a login is refused: the session reports Connecting, then LoginFailed and Disconnected, and
// stays without login rules or request factory. Requests sent while not connected fail through RequestFailed.
namespace fxcore2
{
    public static class O2GTransport
    {
        /// <summary>The application id sent with each login.</summary>
        public static string ApplicationID { get; set; }

        public static O2GSession createSession() => new();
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
        private O2GSessionStatusCode status = O2GSessionStatusCode.Disconnected;
        private readonly O2GResponseReaderFactory readerFactory = new();

        public event EventHandler<SessionStatusEventArgs> SessionStatusChanged;
        public event EventHandler<LoginFailedEventArgs> LoginFailed;
        public event EventHandler<RequestCompletedEventArgs> RequestCompleted;
        public event EventHandler<RequestFailedEventArgs> RequestFailed;
        public event EventHandler<TablesUpdatesEventArgs> TablesUpdates;

        public O2GSessionStatusCode getSessionStatus() => status;

        /// <summary>The login rules come from the server with a login; no login succeeds here, so there are none.</summary>
        public O2GLoginRules getLoginRules() => null;

        /// <summary>Requests are made only for a logged-in session; no login succeeds here, so there is no factory.</summary>
        public O2GRequestFactory getRequestFactory() => null;

        public O2GResponseReaderFactory getResponseReaderFactory() => readerFactory;

        /// <summary>
        /// Starts a login to the station <paramref name="connection"/> at <paramref name="url"/>. The broker's server
        /// is not here, so no login can succeed: it is refused with an error naming the station and address.
        /// </summary>
        public void login(string user, string password, string url, string connection)
        {
            if (status != O2GSessionStatusCode.Disconnected)
                throw new InvalidOperationException("The session is already " + status);
            SetStatus(O2GSessionStatusCode.Connecting);
            var error = string.IsNullOrEmpty(user) || string.IsNullOrEmpty(password)
                ? "User name and password are required"
                : $"Login refused: the trading server of station '{connection}' at {url} is not reachable";
            LoginFailed?.Invoke(this, new LoginFailedEventArgs(error));
            SetStatus(O2GSessionStatusCode.Disconnected);
        }

        public void logout()
        {
            if (status == O2GSessionStatusCode.Disconnected)
                return;
            SetStatus(O2GSessionStatusCode.Disconnecting);
            SetStatus(O2GSessionStatusCode.Disconnected);
        }

        /// <summary>Sends a request; without a logged-in session it fails through RequestFailed.</summary>
        public void sendRequest(O2GRequest request)
        {
            if (request == null)
                throw new ArgumentNullException(nameof(request));
            if (status != O2GSessionStatusCode.Connected)
                RequestFailed?.Invoke(this, new RequestFailedEventArgs(request.RequestID, "The session is not connected"));
        }

        public void Dispose() => logout();

        private void SetStatus(O2GSessionStatusCode value)
        {
            status = value;
            SessionStatusChanged?.Invoke(this, new SessionStatusEventArgs(value));
        }
    }

    /// <summary>What the server sends with a login: tables loaded with it, system properties, trading settings.</summary>
    public class O2GLoginRules
    {
        private readonly Dictionary<O2GTableType, O2GResponse> tables = new();
        private readonly O2GResponse systemProperties = new(O2GResponseType.SystemProperties);
        private readonly O2GTradingSettingsProvider tradingSettings = new();
        private readonly O2GPermissionChecker permissionChecker = new();

        public bool isTableLoadedByDefault(O2GTableType type) => tables.ContainsKey(type);

        public O2GResponse getTableRefreshResponse(O2GTableType type) => tables.TryGetValue(type, out var response) ? response : null;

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
