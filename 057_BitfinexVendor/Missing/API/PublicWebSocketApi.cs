// The Bitfinex API library's public WebSocket client, absent from the repository: written from
// BitfinexMarketDataVendor's calls (Subscribe/Unsubscribe with a channel and a symbol, NewData and Error events) and
// the exchange's public WebSocket v2 documentation: {"event":"subscribe"} answered by "subscribed" with a channel id,
// then [chanId, snapshot], [chanId, update], [chanId, "te", trade] and [chanId, "hb"] heartbeats.
using System.Net.WebSockets;
using System.Text;
using Bitfinex.API.Models;
using Newtonsoft.Json.Linq;

namespace Bitfinex.API
{
    public class PublicWebSocketApi
    {
        private readonly Uri uri;
        private readonly object sync = new();
        private readonly SemaphoreSlim sendLock = new(1, 1);
        private readonly Dictionary<long, Channel> channels = new();
        private readonly List<(Func<JObject, bool> Match, TaskCompletionSource<JObject> Reply)> pending = new();
        private ClientWebSocket socket;
        private CancellationTokenSource receiving;

        public PublicWebSocketApi(Uri uri) => this.uri = uri;

        public event EventHandler<BitfinexEventArgs> NewData;
        public event EventHandler<BitfinexErrorEventArgs> Error;

        /// <summary>How long Subscribe and Unsubscribe wait for the exchange's answer.</summary>
        public TimeSpan ReplyTimeout { get; set; } = TimeSpan.FromSeconds(10);

        public bool IsConnected => socket?.State == WebSocketState.Open;

        public bool Connect(CancellationToken cancellation, out string message)
        {
            message = null;
            Disconnect();
            var newSocket = new ClientWebSocket();
            try
            {
                newSocket.ConnectAsync(uri, cancellation).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                newSocket.Dispose();
                message = ex.GetBaseException().Message;
                return false;
            }

            socket = newSocket;
            receiving = new CancellationTokenSource();
            var token = receiving.Token;
            _ = Task.Run(() => ReceiveLoop(newSocket, token));
            return true;
        }

        public void Disconnect()
        {
            var oldSocket = socket;
            socket = null;
            receiving?.Cancel();
            lock (sync)
            {
                channels.Clear();
                foreach (var request in pending)
                    request.Reply.TrySetCanceled();
                pending.Clear();
            }

            if (oldSocket == null)
                return;
            try
            {
                if (oldSocket.State == WebSocketState.Open)
                    oldSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None).Wait(TimeSpan.FromSeconds(2));
            }
            catch
            {
                // the peer went away
            }

            oldSocket.Dispose();
        }

        public void Subscribe(string channel, string symbol, CancellationToken cancellation, out string message)
        {
            var request = new JObject { ["event"] = "subscribe", ["channel"] = channel, ["symbol"] = symbol };
            Request(request, x => (string)x["channel"] == channel && (string)x["symbol"] == symbol, "subscribed", cancellation,
                out message);
        }

        public void Unsubscribe(string channel, string symbol, CancellationToken cancellation, out string message)
        {
            long chanId;
            lock (sync)
                chanId = channels.FirstOrDefault(x => x.Value.Name == channel && x.Value.Symbol == symbol).Key;
            message = null;
            if (chanId == 0)
                return;

            var request = new JObject { ["event"] = "unsubscribe", ["chanId"] = chanId };
            Request(request, x => (long?)x["chanId"] == chanId, "unsubscribed", cancellation, out message);
        }

        // Sends a request and waits for the event of that name (or an error) the match picks.
        private JObject Request(JObject request, Func<JObject, bool> match, string replyEvent, CancellationToken cancellation,
            out string message)
        {
            message = null;
            var currentSocket = socket;
            if (currentSocket == null)
            {
                message = "The stream is not connected";
                return null;
            }

            var reply = new TaskCompletionSource<JObject>(TaskCreationOptions.RunContinuationsAsynchronously);
            lock (sync)
                pending.Add((x => ((string)x["event"] == replyEvent || (string)x["event"] == "error") && match(x), reply));
            try
            {
                Send(currentSocket, request.ToString(Newtonsoft.Json.Formatting.None), cancellation);
                if (!reply.Task.Wait(ReplyTimeout, cancellation))
                {
                    message = "No reply from the stream to " + request["event"];
                    return null;
                }

                var answer = reply.Task.Result;
                if ((string)answer["event"] != "error")
                    return answer;

                message = $"{answer["msg"]} ({answer["code"]})";
                return null;
            }
            catch (Exception ex)
            {
                message = ex.GetBaseException().Message;
                return null;
            }
            finally
            {
                lock (sync)
                    pending.RemoveAll(x => x.Reply == reply);
            }
        }

        private void Send(ClientWebSocket currentSocket, string text, CancellationToken cancellation)
        {
            sendLock.Wait(cancellation);
            try
            {
                currentSocket.SendAsync(Encoding.UTF8.GetBytes(text), WebSocketMessageType.Text, true, cancellation).GetAwaiter().GetResult();
            }
            finally
            {
                sendLock.Release();
            }
        }

        private async Task ReceiveLoop(ClientWebSocket currentSocket, CancellationToken token)
        {
            var buffer = new byte[64 * 1024];
            var text = new MemoryStream();
            try
            {
                while (!token.IsCancellationRequested)
                {
                    var result = await currentSocket.ReceiveAsync(buffer, token);
                    if (result.MessageType == WebSocketMessageType.Close)
                        throw new WebSocketException("The stream was closed by the server");

                    text.Write(buffer, 0, result.Count);
                    if (!result.EndOfMessage)
                        continue;

                    var message = Encoding.UTF8.GetString(text.ToArray());
                    text.SetLength(0);
                    try
                    {
                        OnMessage(JToken.Parse(message));
                    }
                    catch (Exception ex)
                    {
                        Error?.Invoke(this, new BitfinexErrorEventArgs(ex));
                    }
                }
            }
            catch (Exception ex) when (!token.IsCancellationRequested)
            {
                Error?.Invoke(this, new BitfinexErrorEventArgs(ex));
            }
            catch
            {
                // disconnected
            }
        }

        private void OnMessage(JToken message)
        {
            if (message is JObject evt)
            {
                OnEvent(evt);
                return;
            }

            if (message is not JArray { Count: >= 2 } array || array[0].Type != JTokenType.Integer)
                return;

            Channel channel;
            lock (sync)
            {
                if (!channels.TryGetValue((long)array[0], out channel))
                    return;
            }

            var payload = array[1];
            if (payload.Type == JTokenType.String)
            {
                // "hb" heartbeats, "tu" repeats "te"
                if ((string)payload == "te" && array.Count > 2)
                    Raise(new BitfinexEventArgs { Trade = ParseTrade(channel.Symbol, array[2]) });
                return;
            }

            if (payload is not JArray data)
                return;

            var isSnapshot = !channel.HasData;
            channel.HasData = true;
            switch (channel.Name)
            {
                case "ticker":
                    Raise(new BitfinexEventArgs { Ticker = ParseTicker(channel.Symbol, data), IsSnapshotData = isSnapshot });
                    break;
                case "book" when data.Count > 0 && data[0] is JArray:
                    Raise(new BitfinexEventArgs { Book = data.Select(x => ParseBookItem(channel.Symbol, x)).ToList(), IsSnapshotData = true });
                    break;
                case "book" when data.Count >= 3:
                    Raise(new BitfinexEventArgs { BookItem = ParseBookItem(channel.Symbol, data) });
                    break;
                case "trades" when data.Count > 0 && data[0] is JArray:
                    foreach (var trade in data)
                        Raise(new BitfinexEventArgs { Trade = ParseTrade(channel.Symbol, trade), IsSnapshotData = true });
                    break;
            }
        }

        private void OnEvent(JObject evt)
        {
            lock (sync)
            {
                // the channel is known before its snapshot, which follows the answer at once
                if ((string)evt["event"] == "subscribed")
                    channels[(long)evt["chanId"]] = new Channel((string)evt["channel"], (string)evt["symbol"]);
                else if ((string)evt["event"] == "unsubscribed")
                    channels.Remove((long)evt["chanId"]);

                var request = pending.FirstOrDefault(x => x.Match(evt));
                if (request.Reply == null && (string)evt["event"] == "error")
                    request = pending.FirstOrDefault();
                if (request.Reply != null)
                {
                    request.Reply.TrySetResult(evt);
                    return;
                }
            }

            if ((string)evt["event"] == "error")
                Error?.Invoke(this, new BitfinexErrorEventArgs(new Exception($"{evt["msg"]} ({evt["code"]})")));
        }

        private void Raise(BitfinexEventArgs args) => NewData?.Invoke(this, args);

        private static BitfinexTicker ParseTicker(string symbol, JArray x) => new()
        {
            Pair = symbol,
            Bid = (decimal)x[0],
            BidSize = (decimal)x[1],
            Ask = (decimal)x[2],
            AskSize = (decimal)x[3],
            DailyChange = (decimal)x[4],
            DailyChangePercent = (decimal)x[5],
            LastPrice = (decimal)x[6],
            Volume = (decimal)x[7],
            High = (decimal)x[8],
            Low = (decimal)x[9]
        };

        private static BitfinexBookItem ParseBookItem(string symbol, JToken x) => new()
        {
            Pair = symbol,
            Price = (decimal)x[0],
            Count = (int)x[1],
            Amount = (decimal)x[2]
        };

        private static BitfinexTrade ParseTrade(string symbol, JToken x) => new()
        {
            Pair = symbol,
            Id = (long)x[0],
            Timestamp = (long)x[1],
            Amount = (decimal)x[2],
            Price = (decimal)x[3]
        };

        private sealed class Channel
        {
            public Channel(string name, string symbol)
            {
                Name = name;
                Symbol = symbol;
            }

            public string Name { get; }
            public string Symbol { get; }
            public bool HasData { get; set; }
        }
    }
}
