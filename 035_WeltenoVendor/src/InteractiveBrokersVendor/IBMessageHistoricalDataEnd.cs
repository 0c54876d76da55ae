/*
 * Marks the end of a historical data request, carrying the start and end strings as received.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageHistoricalDataEnd : IBMessageRequestEnd
    {
        public readonly string Start;
        public readonly string End;

        public IBMessageHistoricalDataEnd(int reqId, string start, string end) : base(reqId)
        {
            Start = start;
            End = end;
        }
    }
}
