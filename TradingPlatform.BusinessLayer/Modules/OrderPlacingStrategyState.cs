namespace TradingPlatform.BusinessLayer.Modules;

/// <summary>Where an order-placing strategy is: created, running its placement, stopping, or done.</summary>
public enum OrderPlacingStrategyState
{
    Created,
    Running,
    WaitConditions,
    Processing,
    Stopping,
    Finished,
    Cancelled,
    Failed,
    Started = Running,
    Executing = Running,
}
