// Stand-in for the R|API order parameters (com.prideren.rapi.OrderParams): what an order placement carries.
namespace com.prideren.rapi
{
    public class OrderParams
    {
        // Trigger of a touched order: the symbol/exchange watched, the price watched and how it is compared.
        public string TriggerExchange { get; set; }
        public string TriggerSymbol { get; set; }
        public CmpOperator TriggerCmpOperator { get; set; }
        public int TriggerPriceId { get; set; }

        // "yes" sends the order on as a market order when the exchange rejects it.
        public string ToMarketOnReject { get; set; }

        // Cancel after a number of seconds, or at a time given as seconds since the Unix epoch plus microseconds.
        public bool CancelAfterFlag { get; set; }
        public int CancelAfter { get; set; }
        public bool CancelSsboeFlag { get; set; }
        public int CancelSsboe { get; set; }
        public bool CancelUsecsFlag { get; set; }
        public int CancelUsecs { get; set; }
    }
}
