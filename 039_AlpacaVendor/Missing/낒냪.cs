using TradingPlatform.BusinessLayer.Integration;

namespace 낒
{
    /// <summary>
    /// AlpacaBroker's base under its obfuscated name: the part's own VendorBase, whose PushMessage AlpacaBroker calls
    /// as 낿.
    /// </summary>
    internal abstract class 낒냪 : AlpacaVendor.Internal.VendorBase
    {
        protected internal void 낿(Message message) => PushMessage(message);
    }
}
