namespace GateIOVendor
{
    using System;
    using System.Net.WebSockets;
    using System.Security.Cryptography;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// One public WebSocket of the exchange (spot or one futures settle). Requests are
    /// {time, channel, event: subscribe|unsubscribe, payload}; every "update"/"all" message goes to the handler.
    /// </summary>
    internal class GateIOStream : IDisposable
    {
        private readonly ClientWebSocket socket = new();
        private readonly Action<JObject> onMessage;
        private readonly CancellationTokenSource cts = new();
        private readonly SemaphoreSlim sendLock = new(1, 1);

        public GateIOStream(Action<JObject> onMessage) => this.onMessage = onMessage;

        public bool IsOpen => this.socket.State == WebSocketState.Open;

        public void Connect(string url, CancellationToken token)
        {
            this.socket.ConnectAsync(new Uri(url), token).GetAwaiter().GetResult();
            Task.Run(this.ReceiveLoop);
        }

        public void Subscribe(string channel, params string[] payload) => this.Send(channel, "subscribe", payload);

        public void Unsubscribe(string channel, params string[] payload) => this.Send(channel, "unsubscribe", payload);

        /// <summary>
        /// A private (account) channel: the request carries auth {method, KEY, SIGN}, SIGN a hex HMAC-SHA512 under the
        /// API secret; the method and the signed text are built from the part's hidden accessors as its own login does.
        /// </summary>
        public void SubscribeSigned(string channel, string apiKey, string secret, params string[] payload)
        {
            long time = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            if (payload == null || payload.Length == 0)
                payload = new[] { a.ac.냲() };
            using var hmac = new HMACSHA512(Encoding.UTF8.GetBytes(secret));
            string sign = Convert.ToHexString(hmac.ComputeHash(Encoding.UTF8.GetBytes($"{a.ac.냷()}{channel}{a.ac.냊()}{time}"))).ToLowerInvariant();
            this.Send(JsonConvert.SerializeObject(new { time, channel, @event = "subscribe", payload, auth = new { method = a.ac.낧(), KEY = apiKey, SIGN = sign } }));
        }

        private void Send(string channel, string @event, string[] payload)
            => this.Send(JsonConvert.SerializeObject(new { time = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), channel, @event, payload }));

        private void Send(string json)
        {
            if (!this.IsOpen)
                return;
            this.sendLock.Wait();
            try
            {
                this.socket.SendAsync(Encoding.UTF8.GetBytes(json), WebSocketMessageType.Text, true, this.cts.Token).GetAwaiter().GetResult();
            }
            catch (Exception)
            {
            }
            finally
            {
                this.sendLock.Release();
            }
        }

        private async Task ReceiveLoop()
        {
            var buffer = new byte[64 * 1024];
            var text = new StringBuilder();
            try
            {
                while (this.socket.State == WebSocketState.Open && !this.cts.IsCancellationRequested)
                {
                    var result = await this.socket.ReceiveAsync(buffer, this.cts.Token);
                    if (result.MessageType == WebSocketMessageType.Close)
                        break;
                    text.Append(Encoding.UTF8.GetString(buffer, 0, result.Count));
                    if (!result.EndOfMessage)
                        continue;
                    var message = text.ToString();
                    text.Clear();
                    try
                    {
                        var json = JObject.Parse(message);
                        var ev = (string)json["event"];
                        // A refused request (e.g. a private channel's signature) is logged, as the part's clients do.
                        if (json["error"] is JObject error && error.HasValues)
                            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log($"{json["channel"]}: {error.ToString(Formatting.None)}", TradingPlatform.BusinessLayer.LoggingLevel.Error);
                        else if (ev == "update" || ev == "all")
                            this.onMessage(json);
                    }
                    catch (Exception)
                    {
                        // A message that is not JSON is dropped.
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        public void Dispose()
        {
            this.cts.Cancel();
            try
            {
                if (this.socket.State == WebSocketState.Open)
                    this.socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None).Wait(1000);
            }
            catch (Exception)
            {
            }

            this.socket.Dispose();
        }
    }
}
