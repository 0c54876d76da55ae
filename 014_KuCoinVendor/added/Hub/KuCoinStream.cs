namespace KuCoinVendor.Hub
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Net.WebSockets;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;
    using global::KuCoinVendor.Api.Models;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The exchange's WebSocket feed: the address is the first instance server of the bullet handshake plus
    /// "?token=" and its token; the server greets with "welcome", the client pings every pingInterval ms, and
    /// topics are subscribed and unsubscribed one message each. Data messages ("type":"message") go to the handler.
    /// </summary>
    internal class KuCoinStream : IDisposable
    {
        private const string TOKEN_KEY = "token";

        private readonly ClientWebSocket socket = new();
        private readonly CancellationTokenSource stop = new();
        private readonly SemaphoreSlim sendLock = new(1, 1);
        private readonly Action<JObject> onMessage;
        private readonly TaskCompletionSource<bool> welcome = new(TaskCreationOptions.RunContinuationsAsynchronously);
        private Timer pingTimer;
        private long requestId;

        public KuCoinStream(Action<JObject> onMessage) => this.onMessage = onMessage;

        public bool IsOpen => this.socket.State == WebSocketState.Open;

        public void Connect(ConnectionInfo info, CancellationToken token)
        {
            var server = info.InstanceServers.First();
            var url = new Uri(server.Endpoint + "?" + TOKEN_KEY + "=" + info.Token);
            this.socket.ConnectAsync(url, token).GetAwaiter().GetResult();
            _ = Task.Run(this.ReceiveLoop);
            if (!this.welcome.Task.Wait(TimeSpan.FromSeconds(10), token))
                throw new TimeoutException("no welcome");

            int interval = server.PingInterval > 0 ? server.PingInterval : 18000;
            this.pingTimer = new Timer(_ => this.Send(new { id = this.NextId(), type = "ping" }), null, interval, interval);
        }

        public void Subscribe(string topic, bool privateChannel = false)
            => this.Send(new { id = this.NextId(), type = "subscribe", topic, privateChannel, response = true });

        public void Unsubscribe(string topic, bool privateChannel = false)
            => this.Send(new { id = this.NextId(), type = "unsubscribe", topic, privateChannel, response = true });

        private string NextId() => Interlocked.Increment(ref this.requestId).ToString();

        private void Send(object message)
        {
            if (!this.IsOpen)
                return;
            var bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(message));
            this.sendLock.Wait();
            try
            {
                this.socket.SendAsync(bytes, WebSocketMessageType.Text, true, this.stop.Token).GetAwaiter().GetResult();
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
            var buffer = new byte[16 * 1024];
            try
            {
                while (this.IsOpen && !this.stop.IsCancellationRequested)
                {
                    using var ms = new MemoryStream();
                    WebSocketReceiveResult result;
                    do
                    {
                        result = await this.socket.ReceiveAsync(buffer, this.stop.Token);
                        ms.Write(buffer, 0, result.Count);
                    }
                    while (!result.EndOfMessage);

                    if (result.MessageType == WebSocketMessageType.Close)
                        break;

                    var json = JObject.Parse(Encoding.UTF8.GetString(ms.ToArray()));
                    switch ((string)json["type"])
                    {
                        case "welcome":
                            this.welcome.TrySetResult(true);
                            break;
                        case "message":
                            try { this.onMessage(json); } catch (Exception) { }
                            break;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        public void Dispose()
        {
            this.pingTimer?.Dispose();
            try
            {
                if (this.IsOpen)
                    this.socket.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None).Wait(2000);
            }
            catch (Exception)
            {
            }

            this.stop.Cancel();
            this.socket.Dispose();
        }
    }
}
