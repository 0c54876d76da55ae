/*
 * Zoom-out button that paints the base background, then an 11-pixel horizontal stroke at row
 * offset 9 as its minus sign.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins.ChartZooms.Buttons;

internal class ZoomOutButton : ZoomButton
{
	public ZoomOutButton(SolidBrush backBrush, SolidBrush backBrushHover)
		: base(backBrush, backBrushHover)
	{
	}

	public override void Draw(System.Drawing.Graphics gr)
	{
		base.Draw(gr);
		gr.DrawLine(ContentPen, Bounds.X + 4, Bounds.Y + 9, Bounds.X + 15, Bounds.Y + 9);
	}
}
