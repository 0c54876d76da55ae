/*
 * Event payload carrying raw text or bytes, stream metadata, a parsed message object or an error;
 * Empty builds a new instance on each access.
 */
namespace StreamConnectionManager.Models;

public class StreamConnectionEventArgs : EventArgs
{
    public string Text { get; init; }
    public byte[] Data { get; init; }
    public StreamMetadata StreamMetadata { get; init; }
    public object ParsedMessage { get; init; }
    public StreamConnectionError Error { get; init; }
    
    public static StreamConnectionEventArgs Empty => new();
}
