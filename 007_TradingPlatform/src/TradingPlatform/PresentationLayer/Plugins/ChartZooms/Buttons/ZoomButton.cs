/*
 * Base for the square chart zoom buttons. The owner sets Bounds and Enabled, feeds mouse positions
 * to UpdateHover and calls Draw. It then calls PerformClick, which raises Click only while the
 * last hover test hit the button.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ChartZooms.Buttons;

internal abstract class ZoomButton
{
	private const int DisabledAlpha = 127;

	private SolidBrush defaultBackBrush;

	private SolidBrush backBrush;

	private SolidBrush contentBrush;

	private SolidBrush hoverBackBrush;

	private Pen contentPen;

	private Pen hoverContentPen;

	private Pen disabledContentPen;

	public bool IsHovered;

	public Rectangle Bounds;

	/// <summary>
	/// Glyph pen priority: the disabled pen, then the hover pen, then the colour of the second
	/// constructor brush, then the themed pen.
	/// </summary>
	protected Pen ContentPen
	{
		get
		{
			if (!this.Enabled)
			{
				return this.disabledContentPen;
			}
			if (!this.IsHovered)
			{
				if (!(this.contentBrush == null))
				{
					return new Pen(this.contentBrush.Color);
				}
				return this.contentPen;
			}
			return this.hoverContentPen;
		}
	}

	public event Action Click;

	public bool Enabled = true;

	public ZoomButton(SolidBrush backBrush, SolidBrush backBrushHover)
	{
		// ApplyTheme never replaces either supplied brush, so both outlive theme changes.
		this.contentBrush = backBrushHover;
		this.backBrush = backBrush;
		this.ApplyTheme();
	}

	public virtual void Draw(System.Drawing.Graphics gr)
	{
		// A disabled button gets no background, only the glyph drawn by its subclass.
		if (this.Enabled)
		{
			if (this.IsHovered)
			{
				gr.FillRectangle(this.hoverBackBrush, this.Bounds);
			}
			else
			{
				gr.FillRectangle(this.backBrush ?? this.defaultBackBrush, this.Bounds);
			}
		}
	}

	public virtual void ApplyTheme()
	{
		this.defaultBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
		this.hoverBackBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.MiddleBackColor);
		this.contentPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
		this.disabledContentPen = new Pen(Color.FromArgb(DisabledAlpha, Application.Instance.Themes.SelectedTheme.DisabledTextColor));
		this.hoverContentPen = new Pen(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
	}

	public void UpdateHover(Point location)
	{
		// Contains excludes the right and bottom edges: with Bounds (10, 10, 20, 20), the point
		// (29, 29) hovers and (30, 30) does not.
		this.IsHovered = this.Bounds.Contains(location);
	}

	public void PerformClick()
	{
		if (this.IsHovered)
		{
			this.Click?.Invoke();
		}
	}
}
