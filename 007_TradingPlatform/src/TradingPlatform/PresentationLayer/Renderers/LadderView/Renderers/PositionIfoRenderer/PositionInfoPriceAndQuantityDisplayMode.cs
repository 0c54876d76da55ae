using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    /// <summary>
    /// Position info price and quantity value display mode
    /// </summary>
    public enum PositionInfoPriceAndQuantityDisplayMode
    {
        /// <summary>
        /// Which of price and quantity the position info shows; the AverageOpenPrice caption is
        /// just "Price".
        /// </summary>
        [Description("None")]
        None,
        [Description("Price")]
        AverageOpenPrice,
        [Description("Quantity")]
        Quantity,
        [Description("Quantity & Price")]
        QuantityAndAverageOpenPrice
    }
}
