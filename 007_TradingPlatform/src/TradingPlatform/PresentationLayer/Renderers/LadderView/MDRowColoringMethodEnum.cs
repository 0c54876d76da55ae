/*
 * Lists the methods for coloring rows, each with a Description label; ByRows is 0 and so the
 * default.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    public enum MDRowColoringMethodEnum
    {
        [Description("By rows")]
        ByRows,
        [Description("By cumulative size")]
        ByCumulativeSize,
        [Description("By price")]
        ByPrice,
        [Description("Relative to size")]
        RelativeToSize,
        [Description("Step to max size")]
        StepToMaxSize
    }
}
