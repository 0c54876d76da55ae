namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>Quote subscriptions open on the symbol (all kinds).</summary>
    public int SubscriptionsCount
    {
        get
        {
            lock (this.subscriptionLocker)
                return this.subscriptions.Values.Sum();
        }
    }
}
