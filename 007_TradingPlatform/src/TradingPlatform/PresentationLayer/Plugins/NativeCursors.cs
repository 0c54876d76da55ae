/*
 * Cursor shapes for a control's CursorNative property, where Default is 0, so a zero or unset
 * value selects Default.
 */
using System.Runtime.CompilerServices;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Cursor types.
    /// </summary>
    public enum NativeCursors
    {
        Default,
        VSplit,
        Hand,
        Cross,
        None,
        HSplit,
        SizeAll,
        SizeNS,
        VSplitScroll,
        HorizontalScroll,
        HorizontalSplit,
        Move,
        VerticalScroll,
        VerticalSplit,
    }
}
