// Stand-in for the socket-stream library (AlvoTo.Modules.ServerStream) that is not in the repository.
namespace AlvoTo.Modules.ServerStream;

public enum StreamState
{
    Disconnected,
    Connecting,
    Connected,
}
