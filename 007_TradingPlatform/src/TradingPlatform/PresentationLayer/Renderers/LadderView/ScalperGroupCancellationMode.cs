using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Which orders of a group get cancelled; Description gives the caption shown.
    /// </summary>
    public enum ScalperGroupCancellationMode
    {
        [Description("Cancel all")]
        All,
        [Description("Cancel first")]
        First,
        [Description("Cancel last")]
        Last,
        // the DOM order columns: cancel all at once, in the cancel priority
        AllSimultaneously = All
    }
}
