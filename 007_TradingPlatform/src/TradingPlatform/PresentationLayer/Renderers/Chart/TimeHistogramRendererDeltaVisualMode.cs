using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Defines visual modes for rendering delta values in the time histogram renderer.
    /// </summary>
    public enum TimeHistogramRendererDeltaVisualMode
    {
        /// <summary>
        /// Mirror mode shows delta volume in each category as after (green)/before(red) components.
        /// </summary>
        [Description("Mirror")]
        Mirror,

        /// <summary>
        /// Standard mode shows delta volume in each category as progressive (red to green).
        /// </summary>
        [Description("Standard")]
        Standard,
    }
}
