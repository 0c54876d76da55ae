// The login types that src/MelviRio/Authorization.cs and MelviRioDataVendor.cs name and the part does not hold, written from
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
// their callers: setting and header names, the login request and reply, the environment.
using System.Text.Json.Serialization;

namespace MelviRio
{
    internal enum Environments
    {
        demo = 0,
        live = 1,
    }

    /// <summary>The API versions the login request can ask for.</summary>
    internal enum ClientVersion
    {
        Initial = 0,
        ParameterWithDetailsVersion = 1,
    }

    internal static class SettingsNames
    {
        /// <summary>The login service. Points at the firm's placeholder host; a test points it at its server.</summary>
        internal static string AuthUrl = 낗.Consts.AUTH_URL;
        internal const string XClientIdHeader = "X-Client-Id";
        internal const string XClientIdHeaderValue = 낗.Consts.CLIENT_SECRET;
        /// <summary>The reply header carrying the trading WebSocket address.</summary>
        internal const string XWsHeader = "X-Ws";
        internal const string VendorName = "MelviRio";

        // The names 070's DxFeedRealVendor reads on its token path.
        internal const string ConnectionSettings = "ConnectionGroup";
        internal const string Token = "AuthToken";
        internal const string AvailableExchanges = "AllowedSubscriptions";
        internal const string EnvironmentNodeName = "Enviroment";
        internal const string UseLiveQuotesNodeName = "UseLiveQuotes";
    }

    /// <summary>The API version the login asks for.</summary>
    internal static class Version
    {
        internal const ClientVersion ParameterWithDetailsVersion = ClientVersion.ParameterWithDetailsVersion;
    }

    /// <summary>A reply of the login service: Message holds the error text.</summary>
    internal class ResultBase
    {
        [JsonPropertyName("message")]
        public string Message { get; set; }
    }

    internal class AuthRequestInfo
    {
        [JsonPropertyName("login")]
        public string Login { get; set; }
        [JsonPropertyName("password")]
        public string Password { get; set; }
        [JsonPropertyName("withDetails")]
        public bool WithDetails { get; set; }
        [JsonPropertyName("version")]
        public ClientVersion Version { get; set; }
        [JsonPropertyName("environment")]
        public Environments Environment { get; set; }
    }

    internal class AuthInfo : ResultBase
    {
        [JsonPropertyName("token")]
        public string Token { get; set; }
        /// <summary>Allowed exchanges, several joined by ';' in one entry.</summary>
        [JsonPropertyName("details")]
        public string[] Details { get; set; } = Array.Empty<string>();
        /// <summary>The trading WebSocket address, from the reply header.</summary>
        [JsonIgnore]
        public string Wss { get; set; }
    }

    /// <summary>What the dxFeed data vendor of this connection offers beyond a vendor.</summary>
    internal interface IMelviRio
    {
        MessageSymbolInfo GetActiveFuturesContract(string symbol, CancellationToken token);
    }
}
