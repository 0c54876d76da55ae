/*
 * Maps one Point to another; Point is a struct, so the callee receives a copy.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public delegate Point ToolBarRendererBaseItemPointToScreenHandler(Point p);
}
