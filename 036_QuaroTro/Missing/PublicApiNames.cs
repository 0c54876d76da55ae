// The names the part's market-data client (src/_/QuavaBexPublicApi.cs, namespace 냂; the vendor names it QuavaBexClient),
// its stream delegates (src/_/IVendorWSInterface.cs) and stream adapters (ExchangeMessageAdapter, MarketDataMessageAdapter:
// their channel resolver 냂냏 is IVendorWSInterface.cs' IStreamMetadataProvider) stand under: the hidden names are the part's own classes under
// their plain names (credentials, WebSocketApiClient, QuavaBexSymbolSubscription, the market-data models of API/Models,
// the REST and stream envelopes of API/Infrastructure), and the plain handler names the vendor and the stream client
// use are the delegates of IVendorWSInterface.cs.
global using QuavaBexClient = 냂.QuavaBexPublicApi;
global using 냂냗 = QuaroTro.VendorScaffolding.Credentials.VendorCredentials;
global using 냂냉 = QuaroTro.API.Infrastructure.WebSocketApiClient;
global using 냂냾 = QuaroTro.Connection.QuavaBexSymbolSubscription;
global using 냂넃 = QuaroTro.API.QuavaBexSubscriptionType;
global using 냂냓 = QuaroTro.API.Models.QuavaBexTrade;
global using 냂냛 = 냂.BestQuote;
global using 냂냷 = QuaroTro.API.Models.QuavaBexOrderBook;
global using 냂낱 = QuaroTro.API.Models.QuavaBexTicker;
global using QuavaBexMarketInfo = QuaroTro.API.Models.QuavaBexTicker;
global using 냂낪 = QuaroTro.API.QuavaBexCandleData;
global using QuavaBexCandle = QuaroTro.API.QuavaBexCandleData;
global using 냂냰 = QuaroTro.API.Infrastructure.ApiResponse;
global using 냂낳 = QuaroTro.API.Infrastructure.WsResponseBase;
global using 냂낛 = QuaroTro.API.Infrastructure.WsRequest;
global using 냂냿 = 냂.ClientResultHandler;
global using QuavaBexTradeHandler = 냂.ClientResultHandler;
global using 냂낫 = 냂.ClientEventHandler;
global using QuavaBexQuoteHandler = 냂.ClientEventHandler;
global using 냂넊 = 냂.ClientMessageHandler;
global using QuavaBexOrderBookHandler = 냂.ClientMessageHandler;
global using 냂냃 = 냂.StateChangedHandler;
global using QuavaBexMarketInfoHandler = 냂.StateChangedHandler;
global using 냂냍 = 냂.MessageHandler;
global using QuavaBexMessageHandler = 냂.MessageHandler;
global using ConnectionErrorHandler = 냂.MessageHandler;
global using 냂넋 = 냂.JsonMessageHandler;
global using 냂냏 = 냂.IStreamMetadataProvider;
global using ChannelDataHandler = 냂.JsonMessageHandler;
using System.Text.Json;
using QuaroTro.API.Infrastructure;
using QuaroTro.API.Messages;
using QuaroTro.API.RequestBuilders;
using QuaroTro.Connection;

namespace 냂
{
    /// <summary>The REST answer (ApiResponse&lt;T&gt;) under its hidden name; an open generic takes no alias.</summary>
    internal class 냂냑<T> : ApiResponse<T> { }

    /// <summary>A channel's publication (PublicationData&lt;T&gt;) under its hidden name.</summary>
    internal class 냂냺<T> : PublicationData<T> { }

    // Parameter types of IVendorWSInterface.cs's item, data, update and event delegates; no line reads a member.
    internal class 냂냌 { }
    internal class 냂냊 { }

    /// <summary>The part's classes' members under the hidden names the client calls them by.</summary>
    internal static class HiddenNameCalls
    {
        internal static bool 낿(this WebSocketApiClient socket, CancellationToken token, out string error) => socket.Connect(token, out error);
        internal static bool 낿(this WebSocketApiClient socket, string jwt, CancellationToken token, out string error) => socket.Authorize(jwt, token, out error);
        internal static void 낿(this WebSocketApiClient socket) => socket.Disconnect();
        internal static void 낿(this WebSocketApiClient socket, SubscriptionRequest request, string subscriberId, CancellationToken token) => socket.Subscribe(request, subscriberId, token);
        internal static void 낿(this WebSocketApiClient socket, JsonMessageHandler handler) => socket.DataReceived += handler;
        internal static void 낒(this WebSocketApiClient socket, JsonMessageHandler handler) => socket.DataReceived -= handler;
        internal static void 낿(this WebSocketApiClient socket, MessageHandler handler) => socket.ErrorOccurred += handler;
        internal static void 낒(this WebSocketApiClient socket, MessageHandler handler) => socket.ErrorOccurred -= handler;

        internal static bool 낿(this QuavaBexSymbolSubscription symbol, string channel) => symbol.HasChannel(channel);
        internal static bool 낿(this QuavaBexSymbolSubscription symbol, 냂넃 type) => symbol.HasSubscription(type);
        internal static void 낿(this QuavaBexSymbolSubscription symbol, 냂넃 type, string channel, bool inner) => symbol.AddSubscription(type, channel, inner);
        internal static void 낒(this QuavaBexSymbolSubscription symbol, 냂넃 type, string channel, bool inner) => symbol.RemoveSubscription(type, channel, inner);
        internal static bool 낿(this QuavaBexSymbolSubscription symbol, 냂낱 info) => symbol.UpdateQuote(info);
        internal static bool 낒(this QuavaBexSymbolSubscription symbol, 냂낱 info) => symbol.UpdateMarketInfo(info);

        internal static bool 낿(this IStreamMetadataProvider provider, string channel, out StreamConnectionManager.Models.StreamMetadata metadata, out string type) =>
            provider.TryGetStreamMetadata(channel, out metadata, out type);

        internal static QuavaBexPublicRequestBuilder 낿(this QuavaBexPublicRequestBuilder builder, string key, string value) => builder.AddOrUpdateParameter(key, value);
        internal static QuavaBexPublicRequestBuilder 낿(this QuavaBexPublicRequestBuilder builder, string key, long value) => builder.AddOrUpdateParameter(key, value);
    }
}

// A namespace ExchangeMessageAdapter.cs imports and no file fills (it calls no type of it).
namespace ExchangeConnectors { }

namespace 낤
{
    /// <summary>The part's subscription request and channel payload (API/Messages) under their hidden names.</summary>
    internal class 낤낒 : SubscriptionRequest { }
    internal class 낤낭 : ChannelPayload { }

    // Parameter types of IVendorWSInterface.cs's update and event delegates; no line reads a member.
    internal class 낤낰 { }
    internal class 낤낣 { }
}
