namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// Places several orders. A vendor without a batch request places them one by one (PlaceOrder): the result is
    /// the first refusal, else the last success.
    /// </summary>
    public virtual TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
    {
        TradingOperationResult result = null;
        foreach (var order in parameters.OrderParameters ?? Array.Empty<PlaceOrderRequestParameters>())
        {
            order.CancellationToken = parameters.CancellationToken;
            result = this.PlaceOrder(order);
            if (result == null || result.Status != TradingOperationResultStatus.Success)
                return result ?? TradingOperationResult.CreateError(parameters.RequestId, "The vendor gave no answer");
        }
        return result ?? TradingOperationResult.CreateError(parameters.RequestId, "The request holds no order");
    }
}
