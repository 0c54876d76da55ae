// Stand-in for the socket-stream library (AlvoTo.Modules.ServerStream) that is not in the repository: a stream of
// whole packets over a socket. Written from its callers (069, 035, 037, 067).
using System.Net;

namespace AlvoTo.Modules.ServerStream;

public interface IStream
{
    StreamState State { get; }

    /// <summary>A whole packet arrived: StreamEventArgs.Data holds it as the separator cut it.</summary>
    event EventHandler<StreamEventArgs> DataReceived;

    event EventHandler<StreamEventArgs> StateChanged;

    void Connect(EndPoint endPoint);

    void SendData(byte[] data);

    void Disconnect();

    /// <summary>Disconnects, giving a reason (037's VS link passes none).</summary>
    void Disconnect(object reason) => this.Disconnect();
}
