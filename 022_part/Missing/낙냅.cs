namespace 낙;

using BinanceAPI.Models;
using StreamConnectionManager.Models;

/// <summary>
/// The account stream processor a connection builder creates for its trading sub-vendor (implemented by
/// UserDataStreamBase): it gives the config of the account's stream manager, subscribes the account's stream, closes
/// it, and checks that it still lives.
/// </summary>
internal interface 낙냅
{
    StreamConnectionManagerConfig 낿(CancellationToken cancellationToken);

    void 낒(CancellationToken cancellationToken);

    void 낿();

    void 낿(CancellationToken cancellationToken, out BinanceError error);
}
