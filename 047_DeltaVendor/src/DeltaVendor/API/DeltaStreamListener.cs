/*
 * A listener identified by an id and tied to a manager key for the custom connection library; it
 * forwards every non-null incoming message to the handlers attached to OnMessageEvent.
 */
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
namespace DeltaVendor.API;

internal class DeltaStreamListener : IStreamListener
{
    /// <summary>
    /// Reuses the id as the connection id, so the manager key is built from the same string.
    /// </summary>
    public DeltaStreamListener(string id)
        : this(id, id)
    {
    }

    public DeltaStreamListener(string id, string connectionId)
    {
        Id = id;
        ManagerKey = new StreamConnectionManagerKey(connectionId, StreamConnectionLibrary.Custom);
    }

    public string Id { get; }

    public StreamConnectionManagerKey ManagerKey { get; }

    public event Action<StreamMetadata, object>? OnMessageEvent;

    public void OnMessage(StreamMetadata? streamMetadata, object message)
    {
        // Null messages are dropped before the event is raised. Stream metadata may still arrive
        // as null.
        if (message == null)
            return;
        OnMessageEvent?.Invoke(streamMetadata, message);
    }

    public void OnStreamReconnected(StreamConnectionKey? streamConnectionKey)
    {
    }
}
