using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    /// <summary>
    /// Defines the rendering modes for displaying power trades.
    /// </summary>
    public enum PowerTradesDisplayMode
    {
        /// <summary>
        /// Displays trades as areas.
        /// </summary>
        [Description("Trades area")]
        TradesArea,

        /// <summary>
        /// Displays trades as circles.
        /// </summary>
        [Description("Circle")]
        Circle,

        /// <summary>
        /// Displays trades as squares.
        /// </summary>
        [Description("Square")]
        Square,

        /// <summary>
        /// Displays trades as triangles.
        /// </summary>
        [Description("Triangle")]
        Triangle
    }
}
