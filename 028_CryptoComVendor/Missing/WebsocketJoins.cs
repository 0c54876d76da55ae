using CryptoComVendor.Api.Constants;
using Newtonsoft.Json;

namespace CryptoComVendor.API.Connection
{
    /// <summary>
    /// The names CryptoComWebsocket reads from an absent Constants class, joined to the part's CryptoComWSMethods
    /// (request method names) and the JSON key of the exchange's messages; the texts are its log/error messages.
    /// </summary>
    internal static class Constants
    {
        internal const string MethodKey = "method";
        internal const string HeartbeatMethodKey = CryptoComWSMethods.HeartbeatMethodKey;
        internal const string HeartbeatResponseMethodKey = CryptoComWSMethods.HeartbeatResponseMethodKey;
        internal const string WsSubscribeMethodName = CryptoComWSMethods.WsSubscribeMethodName;
        internal const string WsUnsubscribeMethodName = CryptoComWSMethods.WsUnsubscribeMethodName;
        internal const string CannotConnectMessage = "Cannot connect to the WebSocket";
        internal const string WebSocketErrorMessage = "WebSocket error: ";
        internal const string DashSeparator = " - ";
        internal const string OnMessageMethodName = "OnWebSocketMessage";
    }

    /// <summary>A request on the socket (id, method, its parameters and a nonce): the part's ApiRequest.</summary>
    internal class WsRequest<T> : 냶.ApiRequest<T> { }
}

namespace CryptoComVendor.API
{
    /// <summary>The empty string CryptoComWebsocket passes as the socket's subprotocol, origin and user agent, and
    /// the two-digit lower-case hex format EncryptionUtils writes a byte in.</summary>
    internal static class Helpers
    {
        internal static class String
        {
            internal const string Empty = "";
            internal const string ByteFormat = "{0:x2}";
        }
    }
}

namespace Clients
{
    internal static class ClientExtensions
    {
        /// <summary>Open, as the Clients/ call it: CryptoComWebsocket's Connect.</summary>
        internal static void Open(this CryptoComVendor.API.Connection.CryptoComWebsocket socket) => socket.Connect();

        /// <summary>The period's exchange name (its EnumMember value), through the core's enum helper.</summary>
        internal static string GetEnumMember(this CryptoComVendor.API.Enums.CryptoComPeriod period) =>
            TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetEnumMember(period);
    }
}
