/*
 * Exception that carries the place-order request parameters it concerns along with its message, so
 * a handler can inspect that request.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace LocalCopyTradingPanel.Misc;

public class LocalCopyTradingException : Exception
{
    public PlaceOrderRequestParameters OrderRequestParameters { get; }

    public LocalCopyTradingException(string message, PlaceOrderRequestParameters orderRequestParameters) : base(message)
    {
        OrderRequestParameters = orderRequestParameters;
    }
}
