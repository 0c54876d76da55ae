// Stand-in for the SelmeRen streamer client library: the market-data stream client.
// Wire format of this stand-in (JSON text frames over a WebSocket; an https/http URL is opened as wss/ws):
//   client -> {"action":"login","wmid":..,"username":..,"password":..}
//   server -> {"type":"ctrl","code":"login","status":"ok"|"failed","message":..}
//   client -> {"action":"subscribe"|"unsubscribe","symbols":[..],"types":["MSG_TYPE_QUOTE",..]}
//   server -> {"type":"quote"|"trade"|"pricedata"|"bookorder"|"bookdelete"|"purgebook"|"ivgreeks"|"ctrl", ...fields}
using System.Net.WebSockets;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using SelmeRen.Streamer.Client.Auth;
using SelmeRen.Streamer.Message.Control;
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.Streamer.Client
{
    public enum STATE
    {
        DISCONNECTED,
        CONNECTING,
        LOGIN,
        CONNECTED,
        FAILED,
        CLOSED
    }

    public class StreamConfig
    {
        /// <summary>How long the login reply is awaited.</summary>
        public TimeSpan LoginTimeout { get; set; } = TimeSpan.FromSeconds(30);
    }

    public static class StreamerAPI
    {
        public static MarketdataStream Create(StreamConfig config) => new MarketdataStream(config);
    }

    public class MarketdataStream : IDisposable
    {
        private static readonly Dictionary<string, Type> MessageTypes = new Dictionary<string, Type>(StringComparer.OrdinalIgnoreCase)
        {
            ["quote"] = typeof(Quote),
            ["trade"] = typeof(Trade),
            ["pricedata"] = typeof(PriceData),
            ["bookorder"] = typeof(BookOrder),
            ["bookdelete"] = typeof(BookDelete),
            ["purgebook"] = typeof(PurgeBook),
            ["ivgreeks"] = typeof(IVGreeks),
        };

        private static readonly JsonSerializer Serializer = JsonSerializer.Create(new JsonSerializerSettings
        {
            Converters = { new StringEnumConverter() }
        });

        private readonly StreamConfig config;
        private readonly SemaphoreSlim sendLock = new SemaphoreSlim(1, 1);
        private ClientWebSocket socket;
        private CancellationTokenSource cts;
        private STATE state = STATE.DISCONNECTED;

        public event Action<MarketdataMessage> OnMessage;
        public event Action<Exception> OnError;
        public event Action<CtrlMessage> OnCtrlMessage;
        public event Action<STATE, STATE> OnStateChange;

        public STATE State => state;

        internal MarketdataStream(StreamConfig config)
        {
            this.config = config ?? new StreamConfig();
        }

        /// <summary>Starts connecting and logging in; progress is reported through OnStateChange.</summary>
        public void Open(string url, EnduserCredentials credentials)
        {
            cts = new CancellationTokenSource();
            socket = new ClientWebSocket();
            SetState(STATE.CONNECTING);
            _ = Task.Run(() => RunAsync(ToWebSocketUri(url), credentials, cts.Token));
        }

        public void Close()
        {
            cts?.Cancel();
            try
            {
                if (socket?.State == WebSocketState.Open)
                    socket.CloseAsync(WebSocketCloseStatus.NormalClosure, null, CancellationToken.None).Wait(TimeSpan.FromSeconds(2));
            }
            catch (Exception ex)
            {
                OnError?.Invoke(ex);
            }
            if (state != STATE.DISCONNECTED)
                SetState(STATE.CLOSED);
        }

        public void Dispose()
        {
            socket?.Dispose();
            cts?.Dispose();
        }

        /// <summary>Sends a subscription; returns whether it was sent (only while CONNECTED).</summary>
        public bool Subscribe(string[] symbols, MarketdataType[] types) => SendSubscription("subscribe", symbols, types);

        public bool Unsubscribe(string[] symbols, MarketdataType[] types) => SendSubscription("unsubscribe", symbols, types);

        private bool SendSubscription(string action, string[] symbols, MarketdataType[] types)
        {
            if (state != STATE.CONNECTED)
                return false;
            try
            {
                SendAsync(new JObject
                {
                    ["action"] = action,
                    ["symbols"] = new JArray(symbols),
                    ["types"] = new JArray(types.Select(t => t.ToString()))
                }, cts.Token).GetAwaiter().GetResult();
                return true;
            }
            catch (Exception ex)
            {
                OnError?.Invoke(ex);
                return false;
            }
        }

        private async Task RunAsync(Uri uri, EnduserCredentials credentials, CancellationToken token)
        {
            try
            {
                await socket.ConnectAsync(uri, token).ConfigureAwait(false);
                SetState(STATE.LOGIN);
                await SendAsync(new JObject
                {
                    ["action"] = "login",
                    ["wmid"] = credentials?.Wmid,
                    ["username"] = credentials?.Username,
                    ["password"] = credentials?.Password
                }, token).ConfigureAwait(false);

                using (var loginTimeout = CancellationTokenSource.CreateLinkedTokenSource(token))
                {
                    loginTimeout.CancelAfter(config.LoginTimeout);
                    while (state == STATE.LOGIN)
                    {
                        var text = await ReceiveAsync(loginTimeout.Token).ConfigureAwait(false);
                        if (text == null)
                        {
                            SetState(STATE.FAILED);
                            return;
                        }
                        Dispatch(text);
                    }
                }

                while (!token.IsCancellationRequested && state == STATE.CONNECTED)
                {
                    var text = await ReceiveAsync(token).ConfigureAwait(false);
                    if (text == null)
                        break;
                    Dispatch(text);
                }
                if (state == STATE.CONNECTED)
                    SetState(STATE.DISCONNECTED);
            }
            catch (OperationCanceledException) when (token.IsCancellationRequested)
            {
            }
            catch (Exception ex)
            {
                OnError?.Invoke(ex);
                SetState(state == STATE.CONNECTED ? STATE.DISCONNECTED : STATE.FAILED);
            }
        }

        private void Dispatch(string text)
        {
            var json = JObject.Parse(text);
            var type = (string)json["type"];
            if (string.Equals(type, "ctrl", StringComparison.OrdinalIgnoreCase))
            {
                var ctrl = json.ToObject<CtrlMessage>(Serializer);
                OnCtrlMessage?.Invoke(ctrl);
                if (state == STATE.LOGIN && string.Equals(ctrl.Code, "login", StringComparison.OrdinalIgnoreCase))
                    SetState(ctrl.IsOk ? STATE.CONNECTED : STATE.FAILED);
                return;
            }
            if (type != null && MessageTypes.TryGetValue(type, out var messageType))
                OnMessage?.Invoke((MarketdataMessage)json.ToObject(messageType, Serializer));
        }

        private async Task<string> ReceiveAsync(CancellationToken token)
        {
            var buffer = new byte[8192];
            using var ms = new MemoryStream();
            while (true)
            {
                var result = await socket.ReceiveAsync(new ArraySegment<byte>(buffer), token).ConfigureAwait(false);
                if (result.MessageType == WebSocketMessageType.Close)
                    return null;
                ms.Write(buffer, 0, result.Count);
                if (result.EndOfMessage)
                    return Encoding.UTF8.GetString(ms.ToArray());
            }
        }

        private async Task SendAsync(JObject message, CancellationToken token)
        {
            var bytes = Encoding.UTF8.GetBytes(message.ToString(Formatting.None));
            await sendLock.WaitAsync(token).ConfigureAwait(false);
            try
            {
                await socket.SendAsync(new ArraySegment<byte>(bytes), WebSocketMessageType.Text, true, token).ConfigureAwait(false);
            }
            finally
            {
                sendLock.Release();
            }
        }

        private void SetState(STATE newState)
        {
            var old = state;
            if (old == newState)
                return;
            state = newState;
            OnStateChange?.Invoke(old, newState);
        }

        private static Uri ToWebSocketUri(string url)
        {
            var builder = new UriBuilder(url);
            if (builder.Scheme == Uri.UriSchemeHttps) builder.Scheme = "wss";
            else if (builder.Scheme == Uri.UriSchemeHttp) builder.Scheme = "ws";
            return builder.Uri;
        }
    }
}
