namespace KuCoinVendor.Api.Common
{
    using System;

    /// <summary>
    /// Times of the exchange's messages: the same field comes in milliseconds, microseconds or nanoseconds since the
    /// Unix epoch depending on the topic (order-change ts is in nanoseconds), so the unit is told by the size.
    /// </summary>
    internal static class UnixTimeHelper
    {
        internal static DateTime ToDateTime(long value)
        {
            long ticks = value switch
            {
                > 100_000_000_000_000_000 => value / 100,                  // nanoseconds
                > 100_000_000_000_000 => value * 10,                       // microseconds
                _ => value * TimeSpan.TicksPerMillisecond                  // milliseconds
            };
            return DateTime.UnixEpoch.AddTicks(ticks);
        }
    }
}
