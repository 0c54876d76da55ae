using System.Collections.Concurrent;
using System.Text.Json.Nodes;
using ExchangeServers;
using Mitano.Utilities.ResponseWaiter;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace StreamClients.Tests;

/// <summary>
/// 002: the shared stream manager over the plain stream hub.
/// </summary>
public class StreamConnectionManagerTests
{
    private const string TOPIC = "hub";

    [Fact]
    public void TwoListenersShareOneStreamOverOneConnection_LastToLeaveClosesIt()
    {
        using var server = new StreamHubServer();
        var key = new StreamConnectionManagerKey("hub-" + Guid.NewGuid(), StreamConnectionLibrary.NativeDotNet);
        var first = new Listener("first", key);
        var second = new Listener("second", key);
        var stream = new StreamMetadata { Name = "ticker.A", Topic = TOPIC };

        var manager = StreamConnectionManagerFactory.RegisterListener(first, Config(server));
        try
        {
            Assert.Same(manager, StreamConnectionManagerFactory.RegisterListener(second, Config(server)));

            manager.Subscribe(first, [stream]);
            manager.Subscribe(second, [stream]);

            Assert.True(Wait.Until(() => server.SubscribersOf("ticker.A").Length == 1));
            Assert.Equal(1, server.AcceptedSessions);

            server.Publish("ticker.A", "42");
            Assert.True(Wait.Until(() => first.Messages.Contains("ticker.A=42") && second.Messages.Contains("ticker.A=42")));

            // The first to leave: the stream stays, the second still gets it.
            var firstLeft = new ManualResetEventSlim();
            manager.Unsubscribe(first, [stream], firstLeft.Set);
            Assert.True(firstLeft.Wait(TimeSpan.FromSeconds(5)));
            Assert.Single(server.SubscribersOf("ticker.A"));

            server.Publish("ticker.A", "43");
            Assert.True(Wait.Until(() => second.Messages.Contains("ticker.A=43")));
            Assert.DoesNotContain("ticker.A=43", first.Messages);

            // The last to leave: unsubscribed, and the empty connection closed.
            manager.Unsubscribe(second, [stream]);
            Assert.True(Wait.Until(() => server.Sessions.Length == 0));
            Assert.Equal(1, server.AcceptedSessions);
        }
        finally
        {
            StreamConnectionManagerFactory.UnregisterListener(first);
            StreamConnectionManagerFactory.UnregisterListener(second);
        }
    }

    [Fact]
    public void DroppedConnection_IsReconnectedWithItsStreams_AndListenersTold()
    {
        using var server = new StreamHubServer();
        var listener = new Listener("one", new StreamConnectionManagerKey("hub-" + Guid.NewGuid(), StreamConnectionLibrary.NativeDotNet));
        var manager = StreamConnectionManagerFactory.RegisterListener(listener, Config(server));
        var disconnects = new ConcurrentQueue<StreamConnectionError>();
        manager.StreamConnectionDisconnected += (_, e) => disconnects.Enqueue(e.Error);
        try
        {
            manager.Subscribe(listener, [new StreamMetadata { Name = "ticker.B", Topic = TOPIC }]);
            Assert.True(Wait.Until(() => server.SubscribersOf("ticker.B").Length == 1));

            server.Sessions.Single().Drop();

            Assert.True(Wait.Until(() => !disconnects.IsEmpty));
            Assert.False(disconnects.Single().IsCritical);

            Assert.True(Wait.Until(() => server.AcceptedSessions == 2 && server.SubscribersOf("ticker.B").Length == 1));
            server.Publish("ticker.B", "7");
            Assert.True(Wait.Until(() => listener.Messages.Contains("ticker.B=7")));
        }
        finally
        {
            StreamConnectionManagerFactory.UnregisterListener(listener);
        }
    }

    [Fact]
    public void StreamsWhoseConnectFails_AreSubscribedOnALaterTick()
    {
        using var server = new StreamHubServer();
        var listener = new Listener("one", new StreamConnectionManagerKey("hub-" + Guid.NewGuid(), StreamConnectionLibrary.NativeDotNet));
        var attempts = 0;

        // The first connect goes to a closed port and fails; later ones reach the hub.
        var manager = StreamConnectionManagerFactory.RegisterListener(listener, new StreamConnectionManagerConfig
        {
            Endpoint = server.WsUrl("/ws"),
            Limits = new StreamConnectionManagerLimits(10, 10, 10),
            StreamAdapterFactory = _ => new HubAdapter(),
            UrlHandler = (url, _) => Interlocked.Increment(ref attempts) == 1 ? "ws://127.0.0.1:1/ws" : url
        });
        try
        {
            manager.Subscribe(listener, [new StreamMetadata { Name = "ticker.C", Topic = TOPIC }, new StreamMetadata { Name = "ticker.D", Topic = TOPIC }]);

            Assert.True(Wait.Until(() => server.SubscribersOf("ticker.C").Length == 1 && server.SubscribersOf("ticker.D").Length == 1, 15));
            Assert.Equal(1, server.AcceptedSessions);
        }
        finally
        {
            StreamConnectionManagerFactory.UnregisterListener(listener);
        }
    }

    [Fact]
    public void Requests_GetTheirMatchingReplies()
    {
        using var server = new StreamHubServer();
        var listener = new Listener("one", new StreamConnectionManagerKey("hub-" + Guid.NewGuid(), StreamConnectionLibrary.NativeDotNet));
        var manager = StreamConnectionManagerFactory.RegisterListener(listener, Config(server));
        try
        {
            var replies = new[] { "abc", "hello", "xyz" }
                .AsParallel()
                .Select(text => (text, reply: manager.SendRequest(new StreamConnectionKey(TOPIC), text, CancellationToken.None) as JsonObject))
                .ToArray();

            foreach (var (text, reply) in replies)
                Assert.Equal(new string(text.Reverse().ToArray()), (string)reply!["result"]);
        }
        finally
        {
            StreamConnectionManagerFactory.UnregisterListener(listener);
        }
    }

    private static StreamConnectionManagerConfig Config(LocalServer server) => new()
    {
        Endpoint = server.WsUrl("/ws"),
        Limits = new StreamConnectionManagerLimits(10, 10, 10),
        StreamAdapterFactory = _ => new HubAdapter()
    };

    private sealed class Listener(string id, StreamConnectionManagerKey key) : IStreamListener
    {
        public ConcurrentBag<string> Messages { get; } = new();

        public string Id => id;

        public StreamConnectionManagerKey ManagerKey => key;

        public void OnMessage(StreamMetadata streamMetadata, object message) => Messages.Add(streamMetadata.Name + "=" + message);

        public void OnStreamReconnected(StreamConnectionKey streamConnectionKey) { }
    }

    /// <summary>
    /// The hub's framing: subscribe/unsubscribe operations, requests numbered and matched by id,
    /// pushes carrying their stream name.
    /// </summary>
    private sealed class HubAdapter : IStreamConnectionAdapter
    {
        private readonly ResponseWaiter<long> waiter = new(TimeSpan.FromSeconds(5));
        private long counter;

        public IStreamSender StreamSender { get; set; }

        public void Subscribe(StreamMetadata[] streams, CancellationToken cancellationToken) => Send("subscribe", streams, cancellationToken);

        public void Unsubscribe(StreamMetadata[] streams, CancellationToken cancellationToken) => Send("unsubscribe", streams, cancellationToken);

        public object SendRequest(object message, CancellationToken cancellationToken)
        {
            var id = Interlocked.Increment(ref counter);
            var json = new JsonObject { ["op"] = "request", ["id"] = id, ["args"] = new JsonArray((string)message) }.ToJsonString();
            waiter.WaitResponseAfter<JsonObject>(() => StreamSender.Send(json, cancellationToken), id, out var reply, cancellationToken);
            return reply;
        }

        public void Ping(CancellationToken cancellationToken) { }

        public bool TryParseMessage(string json, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;
            var node = JsonNode.Parse(json)!.AsObject();

            if (node["id"] is { } id)
            {
                waiter.CheckResponse(id.GetValue<long>(), node);
                return false;
            }

            if (node["stream"] is not { } stream)
                return false;

            streamMetadata = new StreamMetadata { Name = (string)stream, Topic = TOPIC };
            message = (string)node["data"];
            return true;
        }

        public bool TryParseMessage(byte[] data, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;
            return false;
        }

        private void Send(string op, StreamMetadata[] streams, CancellationToken token) =>
            StreamSender.Send(new JsonObject { ["op"] = op, ["args"] = new JsonArray(streams.Select(s => (JsonNode)s.Name).ToArray()) }.ToJsonString(), token);
    }
}
