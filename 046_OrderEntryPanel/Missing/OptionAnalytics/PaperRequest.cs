using TradingPlatform.BusinessLayer;

namespace OptionAnalyticsPanel.Business
{
    /// <summary>
    /// A paper (test) leg of the option analytics: an order request (symbol, account, side, type, price, quantity) that
    /// the panel holds instead of sending; "Place" turns it into a PlaceOrderRequestParameters. PaperModifyRequest adds
    /// the table/strategy bookkeeping.
    /// </summary>
    public class PaperRequest : OrderRequestParameters
    {
        public override RequestType Type => RequestType.PlaceOrder;

        public PaperRequest()
        {
        }

        public PaperRequest(PaperRequest request)
            : base(request)
        {
        }
    }
}
