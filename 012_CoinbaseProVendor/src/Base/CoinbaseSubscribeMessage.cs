/*
 * Carries one subscribe or unsubscribe request for a symbol and data kind through
 * CoinbaseSubscriptionProcessor's queue. Values are set only in the constructor, since every
 * setter is private; RequestType decides whether the flag for QuoteType is turned on or off.
 */
namespace CoinbaseProVendor.Base
{
    internal class CoinbaseSubscribeMessage
    {
        private CoinbaseRequestType requestType;
        private string symbolId;
        private CoinbaseQuoteType quoteType;

        #region Properties
        public CoinbaseRequestType RequestType { get => requestType; private set => requestType = value; }
        public string SymbolId { get => symbolId; private set => symbolId = value; }
        public CoinbaseQuoteType QuoteType { get => quoteType; private set => quoteType = value; }
        #endregion
        #region Constructors
        public CoinbaseSubscribeMessage(CoinbaseRequestType requestType, string symbolId, CoinbaseQuoteType quoteType)
        {
            RequestType = requestType;
            SymbolId = symbolId;
            QuoteType = quoteType;
        }
        #endregion
    }
}
