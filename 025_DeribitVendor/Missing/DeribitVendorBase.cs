using TradingPlatform.BusinessLayer.Integration;

namespace 냎
{
    internal partial class DeribitVendorBase
    {
        /// <summary>The name the market-data vendor sends its messages under (RaiseMessage).</summary>
        protected void SendMessage(Message message) => this.RaiseMessage(message);
    }
}
