/*
 * Rewrites an already-filled request parameter object in place, moving values from regular order
 * fields into conditional or strategy fields and clearing the originals so only the new fields
 * stay set. Each method must run after the source fields are filled and only once: a second call
 * copies the nulls left by the first over the moved values.
 */
using BinanceAPI.QueryParams;

namespace BinanceAPI.Extensions;

public static class BinanceQueryParamsExtensions
{
    public static void TransformToConditional(this BinanceNewOrderQueryParams request)
    {
        request.AlgoType = "CONDITIONAL";
        request.TriggerPrice = request.StopPrice;
        request.ClientAlgoId = request.NewClientOrderId;
        request.ActivatePrice = request.ActivationPrice;
        request.StopPrice = null;
        request.NewClientOrderId = null;
        request.ActivationPrice = null;
    }

    /// <summary>
    /// Unlike the other transforms, this also clears ClosePosition and ResponseType without moving
    /// them anywhere.
    /// </summary>
    public static void TransformToCmConditional(this BinanceNewOrderQueryParams request)
    {
        request.StrategyType = request.OrderType;
        request.NewClientStrategyId = request.NewClientOrderId;
        request.OrderType = null;
        request.NewClientOrderId = null;
        request.ClosePosition = null;
        request.ResponseType = null;
    }

    public static void TransformToConditional(this BinanceCancelOrderQueryParams request)
    {
        request.AlgoId = request.OrderId;
        request.OrderId = null;
    }

    public static void TransformToConditional(this BinanceOrderQueryParams request)
    {
        request.AlgoId = request.OrderId;
        request.ClientAlgoId = request.OrigClientOrderId;
        request.OrderId = null;
        request.OrigClientOrderId = null;
    }
}
