using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    /// <summary>
    /// Defines how power trades should be colored. 
    /// </summary>
    public enum PowerTradesColoringMode
    {
        /// <summary>
        /// All trades in individual areas have the same color.
        /// </summary>
        [Description("Default")]
        Default,

        /// <summary>
        /// All trades in individual areas have color corresponding to cumulative delta at the moment of high
        /// power trades nearby.
        /// </summary>
        [Description("By delta")]
        ByDelta,

        /// <summary>
        /// All trades in individual areas have color corresponding to individual area cumulative volume.
        /// </summary>
        [Description("By filtered volume")]
        ByFilteredVolume
    }
}
