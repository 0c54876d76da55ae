/*
 * Product types: general, intraday or delivery; General is 0, the default.
 */
using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    [Obfuscation(ApplyToMembers = true, Exclude = true)]
    public enum ProductType
    {
        General,

        Intraday,

        Delivery
    }
}
