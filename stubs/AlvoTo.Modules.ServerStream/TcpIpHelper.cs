// Stands in for the TCP/IP helper of the socket-stream library (AlvoTo.Modules.ServerStream), which is not in the
// repository: the console's client takes a free port for the backtest console from it.
using System.Net;
using System.Net.Sockets;

namespace AlvoTo.Modules.ServerStream;

public static class TcpIpHelper
{
    /// <summary>A TCP port of 127.0.0.1 that is free at the moment of the call (the system picks it).</summary>
    public static int GetRandomUnusedPort
    {
        get
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                return ((IPEndPoint)listener.LocalEndpoint).Port;
            }
            finally
            {
                listener.Stop();
            }
        }
    }
}
