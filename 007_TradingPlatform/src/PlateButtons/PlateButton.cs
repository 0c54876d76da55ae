/*
 * A square button that shows one glyph, tracks whether the pointer is over it and raises Click
 * when pressed while hovered. Its owner sets the position in bounds before each Draw. UpdateHover
 * must run on pointer moves before HandleClick, because HandleClick trusts the stored hover flag.
 */
#nullable disable
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;

namespace PlateButtons;

internal class PlateButton
{
	private readonly StringFormat format;

	/// <summary>
	/// Only X and Y are set from outside; the Height setter keeps Width and Height equal to Height.
	/// </summary>
	public Rectangle bounds;

	private int height;

	private Font font;

	private string glyph;

	private bool isHovered;

	internal int Height
	{
		get
		{
			return height;
		}
		set
		{
			if (height != value)
			{
				height = value;
				bounds.Height = value;
				bounds.Width = value;
			}
		}
	}

	public Font Font
	{
		get
		{
			return font;
		}
		set
		{
			font = value;
		}
	}

	public string Glyph
	{
		get
		{
			return glyph;
		}
		set
		{
			glyph = value;
		}
	}

	public bool IsHovered
	{
		get
		{
			return isHovered;
		}
		private set
		{
			isHovered = value;
		}
	}

	internal event Action Click;

	public PlateButton(string glyph)
	{
		Glyph = glyph;
		bounds = default(Rectangle);
		// The height field starts at 0, so this assignment passes the change check and makes
		// bounds 20 by 20.
		Height = 20;
		format = new StringFormat
		{
			Alignment = StringAlignment.Center,
			LineAlignment = StringAlignment.Center
		};
	}

	internal void Draw(Graphics graphics, Brush hoverBrush, Brush backBrush, Brush textBrush)
	{
		Brush brush = (IsHovered ? hoverBrush : backBrush);
		graphics.FillRectangle(brush, bounds);
		graphics.DrawString(Glyph, Font, textBrush, bounds, format);
	}

	internal void ResetHover()
	{
		IsHovered = false;
	}

	internal bool UpdateHover(ChartMouseNativeEventArgs args)
	{
		IsHovered = bounds.Contains(args.Location);
		return IsHovered;
	}

	internal bool HandleClick(ChartMouseNativeEventArgs args)
	{
		// The click location is not tested here; the result depends on the latest UpdateHover
		// call.
		if (IsHovered)
		{
			Click?.Invoke();
			return true;
		}
		return false;
	}
}
