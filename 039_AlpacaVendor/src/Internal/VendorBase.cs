/*
 * An abstract platform vendor that forwards pushed messages to a replaceable handler and answers
 * every history request with a new empty list.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace AlpacaVendor.Internal
{
    internal abstract class VendorBase : Vendor
    {
        /// <summary>
        /// This stays null until a caller assigns it, despite the default!.
        /// </summary>
        private Action<Message> pushMessageHandler = default!;

        public Action<Message> PushMessageHandler
        {
            get
            {
                return pushMessageHandler;
            }
            set
            {
                pushMessageHandler = value;
            }
        }

        protected VendorBase()
        {
        }

        public void PushMessage(Message message)
        {
            // The null-conditional call makes PushMessage do nothing when no handler is set.
            PushMessageHandler?.Invoke(message);
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            return new List<IHistoryItem>();
        }
    }
}
