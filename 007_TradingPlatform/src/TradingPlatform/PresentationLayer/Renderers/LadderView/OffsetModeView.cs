using System.Reflection;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Represents the units in which offsets are displayed.
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public enum OffsetModeView
    {
        /// <summary>
        /// Excluded from renaming together with all members, so the member names stay stable
        /// wherever they are looked up by name.
        /// </summary>
        Ticks,
        TicksFractionalForForex,
        Points
    }
}
