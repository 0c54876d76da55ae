using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace LMAXVendor
{
    /// <summary>
    /// What the account refresher (AccountMessageGenerator) reads and calls on its vendor: the account message and the
    /// push (the vendor's; the tests, behind the vendor's guard, give their own).
    /// </summary>
    internal interface IAccountMessageVendor
    {
        MessageAccount AccountMessage { get; }

        void PushMessage(Message message);
    }

    public sealed partial class LMAXVendor : IAccountMessageVendor
    {
        /// <summary>The vendor's push, open to its account refresher (AccountMessageGenerator pushes the account message).</summary>
        void IAccountMessageVendor.PushMessage(Message message) => base.PushMessage(message);
    }
}
