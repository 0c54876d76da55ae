using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Explicit values differ from declaration order: Auto is 0, Manual 1, AutoCentered 2,
    /// KeepInView 3.
    /// </summary>
    public enum ChartWindowScaleBehavior 
    {
        [Description("Auto")]
        Auto, 

        /// <summary>
        /// AutoCentered is listed second but has value 2.
        /// </summary>
        [Description("Auto centered")]
        AutoCentered = 2,
        
        [Description("Manual")]
        Manual = 1,

        [Description("Keep in view")]
        KeepInView = 3,

        // the chart settings' name for the manual (fixed) scale
        Fixed = Manual
    }
}
