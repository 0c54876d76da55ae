/*
 * Lists the position figures that can be shown, each with a Description label; None is 0 and so
 * the default. Values follow declaration order, so members added at the end leave the integers of
 * existing ones unchanged.
 */
using System.ComponentModel;
using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    /// <summary>
    /// Position info type enum.
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public enum PositionInfoTypeEnum
    {
        [Description("None")]
        None,
        [Description("Currency")]
        PLByCurrency,
        [Description("Ticks")]
        PLByTicks,
        [Description("Ticks (Qty)")]
        PLByTicksQty,
        [Description("Average open price")]
        AverageOpenPrice,
        [Description("Break even")]
        BreakEven,
        [Description("Net QTY")]
        NetQTY,
        [Description("Long/Short qty")]
        LongShortQty,
        [Description("Long qty")]
        LongQTY,
        [Description("Short qty")]
        ShortQTY,
        [Description("Liquidation price")]
        LiquidationPrice,
        [Description("Points")]
        PLByPoints,
        [Description("Points (Qty)")]
        PLByPointsQty,
        /// <summary>
        /// The gross and net currency members each have a percentage twin whose label ends in ",
        /// %".
        /// </summary>
        [Description("Currency (Gross)")]
        PLByCurrencyGross,
        [Description("Currency (Gross), %")]
        PLByCurrencyGrossPercent,
        [Description("Currency (Net)")]
        PLByCurrencyNet,
        [Description("Currency (Net), %")]
        PLByCurrencyNetPercent,
        /// <summary>
        /// Last member, value 17, counted from None at 0.
        /// </summary>
        [Description("Quantity & Average open price")]
        QuantityAndAverageOpenPrice
    }
}
