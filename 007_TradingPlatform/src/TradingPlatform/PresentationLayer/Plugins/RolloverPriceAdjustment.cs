using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Describes the way to adjust active contract's year or underlying symbol at the rollover.
    /// </summary>
    public enum RolloverPriceAdjustment
    {
        /// <summary>
        /// No adjustment.
        /// </summary>
        [Description("None")]
        None,
        /// <summary>
        /// Difference is computed by last price.
        /// </summary>
        [Description("By last price")]
        ByLastPrice,
        /// <summary>
        /// Difference is computed by custom value.
        /// </summary>
        [Description("By custom value")]
        ByCustomValue,
        AdjustToSecurityPrice,
        CurrentPrice,
        Custom,
        Difference,
        Offset,
        PriceGap,
    }

}
