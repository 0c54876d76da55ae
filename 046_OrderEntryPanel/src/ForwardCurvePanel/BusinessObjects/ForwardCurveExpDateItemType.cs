/*
 * Tells a real expiration date from a custom one in the forward curve.
 */
using TradingPlatform.BusinessLayer;

namespace ForwardCurvePanel.BusinessObjects
{
    public enum ForwardCurveExpDateItemType
    {
        Real,
        Custom
    }
}
