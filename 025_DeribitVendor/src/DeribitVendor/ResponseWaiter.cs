/*
 * Extends the platform's ResponseWaiter with a settable Method string and passes the message id
 * straight to the base constructor.
 */
using TradingPlatform.BusinessLayer.Integration;

namespace DeribitVendor
{
    internal class ResponseWaiter<T> : TradingPlatform.BusinessLayer.Integration.ResponseWaiter<T>
    {
        #region Properties

        public string Method { get; set; }

        #endregion

        #region Constructors

        public ResponseWaiter(long msgId) : base(msgId)
        {
        }

        #endregion
    }
}
