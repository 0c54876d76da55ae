using StreamConnectionManager.Models;

namespace StreamConnectionManager.Abstractions;

/// <summary>
/// What a listener sees of its shared manager.
/// </summary>
public interface IStreamConnectionManager : IDisposable
{
    event EventHandler<StreamConnectionEventArgs> Log;
    event EventHandler<StreamConnectionEventArgs> Error;
    event EventHandler<StreamConnectionEventArgs> StreamConnectionDisconnected;

    /// <summary>
    /// Average round trip of the last ping round.
    /// </summary>
    TimeSpan Ping { get; }

    void Subscribe(IStreamListener listener, StreamMetadata[] streams, Action callback = null);

    void Unsubscribe(IStreamListener listener, StreamMetadata[] streams, Action callback = null);

    object SendRequest(StreamConnectionKey streamKey, object message, CancellationToken cancellationToken);
}
