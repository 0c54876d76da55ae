/*
 * Forwards every stream message straight to its own event without routing, subscribes the given
 * stream metadata as it is, and sends requests on the connection keyed by the API key.
 */
using BybitV5API.API.Requests;
using BybitV5API.API.Responses;
using StreamConnectionManager.Models;
using System.Text.Json;

namespace BybitV5API.ConnectionManager.WebSocketManager;

internal class BybitPrivateWebsocketManager : BybitWebSocketManager
{
    public BybitPrivateWebsocketManager() : base() { }

    public event Action<StreamMetadata, object>? OnMessageReceived;


    protected override void Listener_OnMessageReceived(StreamMetadata meta, object message) => OnMessageReceived?.Invoke(meta, message);

    internal void Subscribe(StreamMetadata streamMetadata) => Manager.Subscribe(Listener, [ streamMetadata ]);

    public virtual BybitWebSocketResponse? SendRequest(string apiKey, BybitWebSocketRequest request, CancellationToken token)
    {
        var jsonDoc = Manager.SendRequest(new(apiKey), request, token) as JsonDocument;

        // A reply that is not a JsonDocument, null included, yields null; otherwise the document
        // is deserialized with default options.
        return jsonDoc is null ? null : JsonSerializer.Deserialize<BybitWebSocketResponse>(jsonDoc, options: null);
    }
}
