/*
 * Adapts the connection manager's listener contract to an internal event: each message that is not
 * null is raised unchanged on OnMessageReceived, and reconnect notices are ignored.
 */
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace BybitV5API.ConnectionManager;

internal class BybitStreamListener : IStreamListener
{
    public string Id { get; }
    public StreamConnectionManagerKey ManagerKey { get; }

    internal event Action<StreamMetadata, object>? OnMessageReceived;

    public BybitStreamListener(string id, string endpoint)
    {
        Id = id;
        ManagerKey = new StreamConnectionManagerKey(endpoint, StreamConnectionLibrary.Bybit);
    }

    /// <summary>
    /// Reuses the id as the endpoint, so the manager key is built from the same string.
    /// </summary>
    public BybitStreamListener(string id) : this(id, id) { }

    public void OnMessage(StreamMetadata streamMetadata, object message)
    {
        if (message is null) return;

        OnMessageReceived?.Invoke(streamMetadata, message);
    }

    public void OnStreamReconnected(StreamConnectionKey streamConnectionKey) { }
}
