/*
 * Declares internal enums naming request progress, connection lifecycle and subscription kinds;
 * the enums do not reference one another.
 */
namespace LMAXVendor
{
    internal enum RequestState
    {
        /// <summary>
        /// Pending starts at 1, so default(RequestState), which is 0, matches no named member.
        /// </summary>
        Pending = 1,
        Sent = 2,
        Completed = 3,
        Failed = 98,
        Unknown = 99
    }

    internal enum ConnectionState
    {
        Disconnected,
        Connecting,
        Connected,
        Disconnecting
    }

    internal enum SubscriptionKind
    {
        None,
        Quotes,
        Level2,
        Trades,
        Instruments,
        Orders
    }
}
