/*
 * Carries the trading schedule returned for a historical request: the start and end strings, the
 * time zone and the session array. The request id is held by the base type, and the array is
 * stored as passed.
 */
using IBApi;

namespace InteractiveBrokersVendor
{
    internal sealed class IBMessageHistoricalSchedule : IBMessageRequestEnd
    {
        public readonly string StartDateTime;
        public readonly string EndDateTime;
        public readonly string TimeZone;
        public readonly HistoricalSession[] Sessions;

        public IBMessageHistoricalSchedule(int reqId, string startDateTime, string endDateTime, string timeZone, HistoricalSession[] sessions) : base(reqId)
        {
            StartDateTime = startDateTime;
            EndDateTime = endDateTime;
            TimeZone = timeZone;
            Sessions = sessions;
        }
    }
}
