namespace TradingPlatform.BusinessLayer;

/// <summary>A trading signal was published, published again with new values, or removed.</summary>
public class TradingSignalEventArgs : EventArgs
{
    public TradingSignal TradingSignal { get; }
    public EntityLifecycle Lifecycle { get; }

    public TradingSignalEventArgs(TradingSignal tradingSignal, EntityLifecycle lifecycle)
    {
        this.TradingSignal = tradingSignal;
        this.Lifecycle = lifecycle;
    }
}
