/*
 * Wraps a reply as typed content or a CoinbaseServiceError. Both are plain settable properties, so
 * nothing prevents both or neither being set, and callers decide which one to read.
 */
namespace CoinbaseProVendor.Models
{
    class CoinbaseWebsocketResult<T>
    {
        public T Content
        {
            get
            {
                return content;
            }
            set
            {
                content = value;
            }
        }
        private T content;

        public CoinbaseServiceError Error
        {
            get
            {
                return error;
            }
            set
            {
                error = value;
            }
        }
        private CoinbaseServiceError error;
    }
}
