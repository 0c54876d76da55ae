using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades
{
    /// <summary>
    /// Full is 0 and the default; None is last at 3.
    /// </summary>
    public enum PowerTradesViewMode
    {
        [Description("Full")]
        Full,

        [Description("Table result")]
        TableResult,

        [Description("Market depth")]
        MarketDepth,

        /// <summary>
        /// None has value 3, so a default-initialized mode is Full.
        /// </summary>
        [Description("None")]
        None,

        // 046's power trades table panel's names: both tables, the depth table only, the power trades table only
        Both = Full,
        DepthOnly = MarketDepth,
        PowerTradesOnly = TableResult,
    }
}
