// Stands in for: an exchange's WebSocket stream endpoint in its plainest form, for the shared
// stream manager's tests. Protocol (JSON text): {"op":"subscribe"|"unsubscribe","args":[names]},
// {"op":"ping"} -> {"op":"pong"}, {"op":"request","id":N,"args":[text]} -> {"id":N,"result":...}
// computed from the request; pushes are {"stream":name,"data":...} to the sessions subscribed.
using System.Text.Json;
using System.Text.Json.Nodes;

namespace ExchangeServers;

public class StreamHubServer : LocalServer
{
    private const string SUBSCRIPTIONS = "subscriptions";

    /// <summary>
    /// Sessions currently subscribed to the stream.
    /// </summary>
    public WebSocketSession[] SubscribersOf(string stream) =>
        Sessions.Where(s => Subscriptions(s).Contains(stream)).ToArray();

    /// <summary>
    /// Sends a push of the stream to every session subscribed to it; returns how many got it.
    /// </summary>
    public int Publish(string stream, string data)
    {
        var text = new JsonObject { ["stream"] = stream, ["data"] = data }.ToJsonString();
        var targets = SubscribersOf(stream);
        foreach (var session in targets)
            session.Send(text);
        return targets.Length;
    }

    protected override void OnMessage(WebSocketSession session, string text)
    {
        var message = JsonNode.Parse(text)!.AsObject();
        var op = (string)message["op"];
        var args = message["args"]?.AsArray().Select(a => (string)a).ToArray() ?? [];

        switch (op)
        {
            case "subscribe":
                lock (Subscriptions(session))
                    foreach (var name in args)
                        Subscriptions(session).Add(name);
                break;
            case "unsubscribe":
                lock (Subscriptions(session))
                    foreach (var name in args)
                        Subscriptions(session).Remove(name);
                break;
            case "ping":
                session.Send("{\"op\":\"pong\"}");
                break;
            case "request":
                // The reply is made from the request: its text reversed and the number of
                // streams this session holds.
                var id = message["id"]!.GetValue<long>();
                var result = new string(string.Join(",", args).Reverse().ToArray());
                session.Send(new JsonObject
                {
                    ["id"] = id,
                    ["result"] = result,
                    ["streams"] = Subscriptions(session).Count
                }.ToJsonString());
                break;
        }
    }

    private static HashSet<string> Subscriptions(WebSocketSession session) =>
        (HashSet<string>)session.State.GetOrAdd(SUBSCRIPTIONS, _ => new HashSet<string>());
}
