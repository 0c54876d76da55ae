/*
 * Fill modes for a tool with more than one fillable area: none, single or double, each with
 * display text.
 */
using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum MultiFillableToolMode
    {
        [Description("None")]
        None, 

        [Description("Single")]
        Single,

        [Description("Double")]
        Double
    }
}
