/*
 * Holds the server time value exactly as the current-time callback delivered it.
 */
namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageCurrentTime : IBMessage
    {
        public readonly long Time;

        public IBMessageCurrentTime(long time)
        {
            Time = time;
        }
    }
}
