/*
 * Zoom-in button that paints the base background first, then a plus sign whose two 10-pixel
 * strokes cross at offset (10, 9) inside the 20-pixel button.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.ChartZooms.Buttons;

internal class ZoomInButton : ZoomButton
{
	public ZoomInButton(SolidBrush backBrush, SolidBrush backBrushHover)
		: base(backBrush, backBrushHover)
	{
	}

	public override void Draw(System.Drawing.Graphics gr)
	{
		base.Draw(gr);
		gr.DrawLine(ContentPen, Bounds.X + 5, Bounds.Y + 9, Bounds.X + 15, Bounds.Y + 9);
		gr.DrawLine(ContentPen, Bounds.X + 10, Bounds.Y + 4, Bounds.X + 10, Bounds.Y + 14);
	}
}
