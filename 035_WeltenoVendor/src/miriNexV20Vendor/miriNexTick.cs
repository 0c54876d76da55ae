/*
 * Two plain data holders: a tick value with its timestamp, and a From/To pair of long values.
 */
namespace miriNexV20Vendor
{
    internal class miriNexTick
    {
        public long Timestamp { get; internal set; }
        public long Tick { get; internal set; }
    }

    internal struct miriNexTimeRange
    {
        public long From { get; set; }
        public long To { get; set; }

        public miriNexTimeRange(long from, long to)
        {
            From = from;
            To = to;
        }
    }
}
