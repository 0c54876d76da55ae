using TradingPlatform.BusinessLayer.Integration;

namespace LMAXVendor
{
    public sealed partial class LMAXVendor
    {
        /// <summary>The vendor's push, open to its account refresher (AccountMessageGenerator pushes the account message).</summary>
        internal new void PushMessage(Message message) => base.PushMessage(message);
    }
}
