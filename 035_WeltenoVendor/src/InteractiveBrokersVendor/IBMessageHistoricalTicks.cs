/*
 * A generic batch of historical ticks, with done copied from the callback; the wrapper uses it for
 * three tick kinds.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageHistoricalTicks<T> : IBMessageRequestEnd
    {
        public readonly T[] ticks;
        public readonly bool done;

        public IBMessageHistoricalTicks(int reqId, T[] ticks, bool done) : base(reqId)
        {
            this.ticks = ticks;
            this.done = done;
        }
    }
}
