namespace GateIOVendor
{
    using System;
    using System.Net.WebSockets;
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

        private void Send(string channel, string @event, string[] payload)
        {
            if (!this.IsOpen)
                return;
            var json = JsonConvert.SerializeObject(new { time = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), channel, @event, payload });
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
                        if (ev == "update" || ev == "all")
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
