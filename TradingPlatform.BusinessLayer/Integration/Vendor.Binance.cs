namespace TradingPlatform.BusinessLayer.Integration;

using TradingPlatform.BusinessLayer.Integration.Limitation;

public abstract partial class Vendor
{
    /// <summary>The vendor's request limits; none by default.</summary>
    public virtual LimitationMetadata GetLimitationMetadata() => new();

    /// <summary>Loads the account's trades and hands them to the callback in one final part.</summary>
    public virtual void GetTrades(TradesHistoryRequestParameters parameters, AccountTradesLoadingCallback callback)
        => callback?.Invoke(this.GetTrades(parameters), true);
}
