using TradingPlatform.BusinessLayer.Integration;

namespace AlpacaVendor.Broker
{
    /// <summary>
    /// AlpacaBroker's base under its obfuscated name: the part's own VendorBase, whose PushMessage AlpacaBroker calls
    /// as 낿.
    /// </summary>
    internal abstract class AlpacaBrokerBase : AlpacaVendor.Internal.VendorBase
    {
        protected internal void 낿(Message message) => PushMessage(message);
    }
}
