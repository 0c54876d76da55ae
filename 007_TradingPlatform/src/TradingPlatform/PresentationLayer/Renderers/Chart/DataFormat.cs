/*
 * Formats for showing a value: none, percent or absolute, each with a Description for display.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DataFormat
    {
        [Description("None")]
        None,

        [Description("Percent")]
        Percent,

        [Description("Absolute")]
        Absolute
    }
}
