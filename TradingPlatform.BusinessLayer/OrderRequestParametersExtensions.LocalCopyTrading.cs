namespace TradingPlatform.BusinessLayer;

public static class OrderRequestParametersExecutionPriceExtensions
{
    /// <summary>The price the requested order executes at: its limit price, or the trigger price of stop kinds; NaN for
    /// market orders (the reverse of <see cref="OrderRequestParameters.SetExecutionPrice"/>).</summary>
    public static double GetExecutionPrice(this OrderRequestParameters request) => request.OrderType?.Behavior switch
    {
        OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit or OrderTypeBehavior.TrailingStop => request.TriggerPrice,
        OrderTypeBehavior.Market => double.NaN,
        _ => request.Price,
    };
}
