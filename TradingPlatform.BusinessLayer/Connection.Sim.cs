using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    /// <summary>Hands each custom message of this connection's vendor, stamped with the connection's id, to the core's
    /// custom-message subscribers.</summary>
    internal void ForwardCustomMessages(Action<CustomMessage> forward)
        => this.SubscribeOnMessage(message =>
        {
            if (message is CustomMessage custom)
            {
                custom.ConnectionId ??= this.Id;
                forward(custom);
            }
        });
}
