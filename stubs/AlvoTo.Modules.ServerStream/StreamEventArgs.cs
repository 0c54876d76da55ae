// Stand-in for the socket-stream library (AlvoTo.Modules.ServerStream) that is not in the repository.
namespace AlvoTo.Modules.ServerStream;

public class StreamEventArgs : EventArgs
{
    public StreamState StreamState { get; }
    public byte[] Data { get; }

    public StreamEventArgs(StreamState streamState, byte[] data = null)
    {
        this.StreamState = streamState;
        this.Data = data;
    }
}
