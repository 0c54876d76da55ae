/*
 * Ends a historical news request for the given id. hasMore keeps the flag passed with the end
 * callback, unchanged.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageHistoricalNewsEnd : IBMessage
    {
        public readonly int RequestId;
        public readonly bool hasMore;

        public IBMessageHistoricalNewsEnd(int requestId, bool hasMore)
        {
            RequestId = requestId;
            this.hasMore = hasMore;
        }
    }
}
