// The socket under DeribitWebSocketApi (on WebSocket4Net), written from its callers: open and wait, close, send a
// request as JSON, and hand each received JSON message on.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using WebSocket4Net;

namespace DeribitVendor
{
    internal class DeribitWebSocket
    {
        private readonly WebSocket webSocket;
        private readonly ManualResetEventSlim opened = new(false);

        public event Action<DeribitRequest> RequestSent;

        public event Action<JContainer> MessageReceived;

        public WebSocketState State => this.webSocket.State;

        public DeribitWebSocket(string url)
        {
            this.webSocket = new WebSocket(url);
            this.webSocket.Opened += (_, _) => this.opened.Set();
            this.webSocket.Closed += (_, _) => this.opened.Set();
            this.webSocket.Error += (_, e) =>
            {
                Core.Instance.Loggers.Log($"Deribit socket error: {e.Exception?.Message}", LoggingLevel.System);
                this.opened.Set();
            };
            this.webSocket.MessageReceived += this.OnMessage;
        }

        /// <summary>Opens the socket; true once it is open, false on failure, timeout (10 s) or cancellation.</summary>
        public bool Connect(CancellationToken token)
        {
            this.opened.Reset();
            this.webSocket.Open();
            try
            {
                this.opened.Wait(TimeSpan.FromSeconds(10), token);
            }
            catch (OperationCanceledException)
            {
            }

            return this.webSocket.State == WebSocketState.Open;
        }

        public void Disconnect()
        {
            if (this.webSocket.State is WebSocketState.Open or WebSocketState.Connecting)
                this.webSocket.Close();
        }

        public void Send(DeribitRequest request)
        {
            if (this.webSocket.State != WebSocketState.Open)
                return;

            this.webSocket.Send(JsonConvert.SerializeObject(request));
            this.RequestSent?.Invoke(request);
        }

        /// <summary>The signed client's name for Send.</summary>
        internal void 낿(DeribitRequest request) => this.Send(request);

        private void OnMessage(object sender, MessageReceivedEventArgs e)
        {
            JContainer message;
            try
            {
                message = JsonConvert.DeserializeObject<JContainer>(e.Message);
            }
            catch (JsonException ex)
            {
                Core.Instance.Loggers.Log($"Deribit socket message not JSON: {ex.Message}", LoggingLevel.System);
                return;
            }

            if (message != null)
                this.MessageReceived?.Invoke(message);
        }
    }
}
