#define UseIBClient

using System.Threading;

#if UseIBClient

namespace InteractiveBrokersVendor
{
    interface IIBClient : IIBClientEvents, IIBClientRequests
    {
        string ServerTime { get; }

        bool Connected { get; }

        void Connect(string host, int port, int clientId, CancellationToken cancellationToken);

        void Disconnect();

        void SetServerLogLevel(int logLevel);
    }
}
#endif
