/*
 * Lays a list of PlateButtons out in one row and forwards hover and click handling to each of
 * them. Draw places the buttons left to right from the given point and records their combined
 * rectangle. Contains tests against that rectangle, so it reflects the position from the last
 * Draw.
 */
#nullable disable
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace PlateButtons;

internal class PlateButtonsPanel : IDisposable
{
	protected readonly IList<PlateButton> buttons;

	private Rectangle bounds;

	public PlateButtonsPanel()
	{
		buttons = new List<PlateButton>();
	}

	internal void Add(PlateButton button)
	{
		buttons.Add(button);
	}

	internal void Draw(Graphics graphics, int x, int y, Brush hoverBrush, Brush backBrush, Brush textBrush)
	{
		// The width grows with each button and the height comes from the first one. For example,
		// three 20-pixel buttons drawn at x=100 give bounds (100, y, 60, 20).
		Rectangle rectangle = new Rectangle(x, y, 0, 0);
		foreach (PlateButton button in buttons)
		{
			button.bounds.X = x;
			button.bounds.Y = y;
			button.Draw(graphics, hoverBrush, backBrush, textBrush);
			x += button.bounds.Width;
			rectangle.Width += button.bounds.Width;
			if (rectangle.Height == 0)
			{
				rectangle.Height = button.Height;
			}
		}
		bounds = rectangle;
	}

	internal void ResetHover()
	{
		foreach (PlateButton button in buttons)
		{
			button.ResetHover();
		}
	}

	internal bool Contains(Point point)
	{
		return bounds.Contains(point);
	}

	public void Dispose()
	{
		buttons.Clear();
	}

	internal bool HandleClick(ChartMouseNativeEventArgs args)
	{
		bool handled = false;
		foreach (PlateButton button in buttons)
		{
			// The loop does not stop at a hit, so every button gets the call.
			if (button.HandleClick(args) && !handled)
			{
				handled = true;
			}
		}
		return handled;
	}

	internal bool UpdateHover(ChartMouseNativeEventArgs args)
	{
		bool hovered = false;
		foreach (PlateButton button in buttons)
		{
			// Every button must run UpdateHover so that buttons no longer under the pointer drop
			// their hover flag.
			if (button.UpdateHover(args) && !hovered)
			{
				hovered = true;
			}
		}
		return hovered;
	}
}
