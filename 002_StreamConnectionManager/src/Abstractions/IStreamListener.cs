using StreamConnectionManager.Models;

namespace StreamConnectionManager.Abstractions;

/// <summary>
/// A consumer of streams. Listeners with equal ManagerKey share one manager; Id tells listeners of
/// one manager apart.
/// </summary>
public interface IStreamListener
{
    string Id { get; }

    StreamConnectionManagerKey ManagerKey { get; }

    void OnMessage(StreamMetadata streamMetadata, object message);

    void OnStreamReconnected(StreamConnectionKey streamConnectionKey);
}
