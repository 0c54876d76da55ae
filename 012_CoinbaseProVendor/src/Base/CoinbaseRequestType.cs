namespace CoinbaseProVendor.Base
{
    /// <summary>
    /// Whether a queued subscription request subscribes or unsubscribes.
    /// </summary>
    internal enum CoinbaseRequestType
    {
        subscribed,
        unsubscribed
    }
}
