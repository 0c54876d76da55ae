/*
 * One bar of historical data tagged with its request id, used for both initial and update bars.
 */
using IBApi;

namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageHistoricalData : IBMessageRequestEnd
    {
        public readonly Bar Bar;
        public IBMessageHistoricalData(int reqId, Bar bar) : base(reqId)
        {
            Bar = bar;
        }
    }
}
