using StreamConnectionManager.Models;

namespace StreamConnectionManager.Abstractions;

/// <summary>
/// Exchange-specific framing for one connection: builds subscribe/unsubscribe/ping/request frames
/// (written through StreamSender) and turns received frames into stream messages.
/// </summary>
public interface IStreamConnectionAdapter
{
    IStreamSender StreamSender { get; set; }

    void Subscribe(StreamMetadata[] streams, CancellationToken cancellationToken);

    void Unsubscribe(StreamMetadata[] streams, CancellationToken cancellationToken);

    object SendRequest(object message, CancellationToken cancellationToken);

    void Ping(CancellationToken cancellationToken);

    bool TryParseMessage(string json, out StreamMetadata streamMetadata, out object message);

    bool TryParseMessage(byte[] data, out StreamMetadata streamMetadata, out object message);
}
