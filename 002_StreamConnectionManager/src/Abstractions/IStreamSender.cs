namespace StreamConnectionManager.Abstractions;

/// <summary>
/// The socket side an adapter writes to: text frames and binary frames.
/// </summary>
public interface IStreamSender
{
    void Send(string message, CancellationToken cancellationToken);

    void Send(byte[] data, CancellationToken cancellationToken);
}
