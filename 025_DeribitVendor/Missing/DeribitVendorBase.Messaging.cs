using TradingPlatform.BusinessLayer.Integration;

namespace 냎
{
    internal partial class DeribitVendorBase
    {
        /// <summary>The name the market-data vendor sends its messages under (RaiseMessage).</summary>
        protected void SendMessage(Message message) => this.RaiseMessage(message);

        /// <summary>
        /// The name the trading vendor sends its messages under: through RaiseMessage too, as the facade and its inner
        /// vendor listen on MessageReceived (the core's Vendor.PushMessage would raise NewMessage, which no one hears).
        /// </summary>
        protected new void PushMessage(Message message) => this.RaiseMessage(message);
    }
}
