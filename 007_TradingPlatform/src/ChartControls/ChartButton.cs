/*
 * Implements a clickable, toggleable chart button drawn as a rounded rectangle whose colors depend
 * on two things: whether it is toggled active and its current mouse state. Each color property
 * rebuilds its cached brush or pen only when the color changes. ApplyTheme runs from the
 * constructor and fills every color from the selected theme, so Draw always has them. The chart
 * forwards mouse moves, presses and releases to OnMouseMove, OnMouseDown and OnMouseUp, which move
 * State between Normal, Hovered and Pressed. A left release inside the button flips IsActive and
 * raises Clicked.
 */
using System;
using System.Drawing;
using ChartWidgets;
using Localization;
using DrawingHelpers;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace ChartControls
{
	internal class ChartButton : ChartWidget
	{
		/// <summary>
		/// Raised after IsActive has been flipped, with the button itself as the argument;
		/// ChartMenuButton overrides it and raises its own copy.
		/// </summary>
		internal virtual event Action<ChartButton> Clicked;

		/// <summary>
		/// Toggle flag that selects the active color set in Draw; it is flipped on each left
		/// release inside the button and is otherwise changed only by callers.
		/// </summary>
		public bool IsActive
		{
			get
			{
				return this.isActive;
			}
			set
			{
				this.isActive = value;
			}
		}

		/// <summary>
		/// Mouse state that picks which colors Draw uses; set by the mouse handlers here and also
		/// by subclasses such as ChartMenuButton and ChartPluginButton.
		/// </summary>
		public WidgetState State
		{
			get
			{
				return this.state;
			}
			set
			{
				this.state = value;
			}
		}

		public Color TextColorNormal
		{
			get
			{
				return this.textColorNormal;
			}
			set
			{
				// An equal color returns early, so reapplying the same theme color keeps the
				// existing brush; every color setter below follows the same pattern for its brush
				// or pen.
				if (this.textColorNormal.Equals(value))
				{
					return;
				}
				this.textColorNormal = value;
				this.textBrushNormal = new SolidBrush(value);
			}
		}

		public Color TextColorHovered
		{
			get
			{
				return this.textColorHovered;
			}
			set
			{
				if (this.textColorHovered.Equals(value))
				{
					return;
				}
				this.textColorHovered = value;
				this.textBrushHovered = new SolidBrush(value);
			}
		}

		public Color ActiveTextColorNormal
		{
			get
			{
				return this.activeTextColorNormal;
			}
			set
			{
				if (this.activeTextColorNormal.Equals(value))
				{
					return;
				}
				this.activeTextColorNormal = value;
				this.activeTextBrushNormal = new SolidBrush(value);
			}
		}

		public Color ActiveTextColorHovered
		{
			get
			{
				return this.activeTextColorHovered;
			}
			set
			{
				if (this.activeTextColorHovered.Equals(value))
				{
					return;
				}
				this.activeTextColorHovered = value;
				this.activeTextBrushHovered = new SolidBrush(value);
			}
		}

		public Color ClickedTextColor
		{
			get
			{
				return this.clickedTextColor;
			}
			set
			{
				if (this.clickedTextColor.Equals(value))
				{
					return;
				}
				this.clickedTextColor = value;
				this.clickedTextBrush = new SolidBrush(value);
			}
		}

		public Color BackgroundColorNormal
		{
			get
			{
				return this.backgroundColorNormal;
			}
			set
			{
				if (this.backgroundColorNormal.Equals(value))
				{
					return;
				}
				this.backgroundColorNormal = value;
				this.backgroundBrushNormal = new SolidBrush(value);
			}
		}

		public Color BackgroundColorHovered
		{
			get
			{
				return this.backgroundColorHovered;
			}
			set
			{
				if (this.backgroundColorHovered.Equals(value))
				{
					return;
				}
				this.backgroundColorHovered = value;
				this.backgroundBrushHovered = new SolidBrush(value);
			}
		}

		public Color ActiveBackgroundColorNormal
		{
			get
			{
				return this.activeBackgroundColorNormal;
			}
			set
			{
				if (this.activeBackgroundColorNormal.Equals(value))
				{
					return;
				}
				this.activeBackgroundColorNormal = value;
				this.activeBackgroundBrushNormal = new SolidBrush(value);
			}
		}

		public Color ActiveBackgroundColorHovered
		{
			get
			{
				return this.activeBackgroundColorHovered;
			}
			set
			{
				if (this.activeBackgroundColorHovered.Equals(value))
				{
					return;
				}
				this.activeBackgroundColorHovered = value;
				this.activeBackgroundBrushHovered = new SolidBrush(value);
			}
		}

		public Color ClickedBackgroundColor
		{
			get
			{
				return this.clickedBackgroundColor;
			}
			set
			{
				if (this.clickedBackgroundColor.Equals(value))
				{
					return;
				}
				this.clickedBackgroundColor = value;
				this.clickedBackgroundBrush = new SolidBrush(value);
			}
		}

		public Color BorderColorNormal
		{
			get
			{
				return this.borderColorNormal;
			}
			set
			{
				if (this.borderColorNormal.Equals(value))
				{
					return;
				}
				this.borderColorNormal = value;
				this.borderPenNormal = new Pen(value);
			}
		}

		public Color BorderColorHovered
		{
			get
			{
				return this.borderColorHovered;
			}
			set
			{
				if (this.borderColorHovered.Equals(value))
				{
					return;
				}
				this.borderColorHovered = value;
				this.borderPenHovered = new Pen(value);
			}
		}

		public Color ActiveBorderColorNormal
		{
			get
			{
				return this.activeBorderColorNormal;
			}
			set
			{
				if (this.activeBorderColorNormal.Equals(value))
				{
					return;
				}
				this.activeBorderColorNormal = value;
				this.activeBorderPenNormal = new Pen(value);
			}
		}

		public Color ActiveBorderColorHovered
		{
			get
			{
				return this.activeBorderColorHovered;
			}
			set
			{
				if (this.activeBorderColorHovered.Equals(value))
				{
					return;
				}
				this.activeBorderColorHovered = value;
				this.activeBorderPenHovered = new Pen(value);
			}
		}

		public Color ClickedBorderColor
		{
			get
			{
				return this.clickedBorderColor;
			}
			set
			{
				if (this.clickedBorderColor.Equals(value))
				{
					return;
				}
				this.clickedBorderColor = value;
				this.clickedBorderPen = new Pen(value);
			}
		}

		public ChartButton()
		{
			// Assigning an empty string through Text still marks the widget for measuring, because
			// the base setter skips only when its current text is non-empty and equal.
			this.Text = string.Empty;
			// Centers the text both ways inside the button rectangle, for every state.
			this.stringFormat = new StringFormat
			{
				Alignment = StringAlignment.Center,
				LineAlignment = StringAlignment.Center
			};
			// Runs last so every brush and pen exists before the first Draw.
			this.ApplyTheme();
		}

		/// <summary>
		/// Calling this again picks up whatever theme is selected at that moment. The inactive
		/// Normal and Hovered states share the secondary background and differ in text and border.
		/// The active states use the primary background. The pressed state uses the accent color
		/// for both border and background.
		/// </summary>
		public override void ApplyTheme()
		{
			this.Font = new Font(Strings.FontName(), 10f);
			this.TextColorNormal = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
			this.BorderColorNormal = Application.Instance.Themes.SelectedTheme.SecondaryBorderColor;
			this.BackgroundColorNormal = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			this.TextColorHovered = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			this.BorderColorHovered = Application.Instance.Themes.SelectedTheme.PrimaryBorderColor;
			this.BackgroundColorHovered = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			this.ActiveTextColorNormal = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
			this.ActiveBorderColorNormal = Application.Instance.Themes.SelectedTheme.SecondaryBorderColor;
			this.ActiveBackgroundColorNormal = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
			this.ActiveTextColorHovered = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
			this.ActiveBorderColorHovered = Application.Instance.Themes.SelectedTheme.PrimaryBorderColor;
			this.ActiveBackgroundColorHovered = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
			this.ClickedTextColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;
			this.ClickedBorderColor = Application.Instance.Themes.SelectedTheme.AccentColor;
			this.ClickedBackgroundColor = Application.Instance.Themes.SelectedTheme.AccentColor;
		}

		/// <summary>
		/// Inside the rectangle a Pressed button stays Pressed, so dragging within it keeps the
		/// pressed look; any other state becomes Hovered. Leaving the rectangle sets Normal, which
		/// also drops a press, so a later release outside leaves it drawn as Normal.
		/// </summary>
		internal virtual void OnMouseMove(ChartMouseNativeEventArgs e)
		{
			if (this.ClientRectangle.Contains(((NativeMouseEventArgs)e).Location))
			{
				if (this.State == WidgetState.Pressed)
				{
					return;
				}
				this.State = WidgetState.Hovered;
			}
			else
			{
				this.State = WidgetState.Normal;
			}
		}

		internal void OnMouseDown(ChartMouseNativeEventArgs e)
		{
			// Only a left press inside the rectangle arms the button; IsLeftButton also marks a
			// non-left event as handled.
			if (this.ClientRectangle.Contains(((NativeMouseEventArgs)e).Location) && this.IsLeftButton(e))
			{
				this.State = WidgetState.Pressed;
			}
		}

		internal virtual void OnMouseUp(ChartMouseNativeEventArgs e)
		{
			// A release outside, or with another button, is ignored and leaves State as it is. A
			// left release inside counts as a click whether or not the press began on the button.
			if (!this.ClientRectangle.Contains(((NativeMouseEventArgs)e).Location) || !this.IsLeftButton(e))
			{
				return;
			}
			// Hovered rather than Normal, because the pointer is still over the button.
			this.State = WidgetState.Hovered;
			this.IsActive = !this.IsActive;
			// Copying the delegate to a local keeps the null check and the call on the same
			// handler list, even if a handler is removed in between.
			Action<ChartButton> action = this.Clicked;
			if (action == null)
			{
				return;
			}
			action(this);
		}

		/// <summary>
		/// Layout runs first so ClientRectangle reflects this frame's position and text width.
		/// Active buttons use the active colors for Normal and Hovered, and inactive ones use the
		/// plain colors. Pressed matches neither branch and is drawn by the last block in both
		/// cases, so a pressed button looks the same whether it is active or not.
		/// </summary>
		public override void Draw(Graphics graphics, int x, int y)
		{
			this.UpdateLayout(graphics, x, y);
			if (this.IsActive)
			{
				if (this.State == WidgetState.Normal)
				{
					GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, this.ClientRectangle, this.Text, this.Font, this.activeBackgroundBrushNormal, this.activeBorderPenNormal, this.ActiveTextColorNormal, this.stringFormat, 2);
				}
				else if (this.State == WidgetState.Hovered)
				{
					GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, this.ClientRectangle, this.Text, this.Font, this.activeBackgroundBrushHovered, this.activeBorderPenHovered, this.ActiveTextColorHovered, this.stringFormat, 2);
				}
			}
			else if (this.State == WidgetState.Normal)
			{
				GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, this.ClientRectangle, this.Text, this.Font, this.backgroundBrushNormal, this.borderPenNormal, this.textColorNormal, this.stringFormat, 2);
			}
			else if (this.State == WidgetState.Hovered)
			{
				GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, this.ClientRectangle, this.Text, this.Font, this.backgroundBrushHovered, this.borderPenHovered, this.textColorHovered, this.stringFormat, 2);
			}
			if (this.State == WidgetState.Pressed)
			{
				GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, this.ClientRectangle, this.Text, this.Font, this.clickedBackgroundBrush, this.clickedBorderPen, this.clickedTextColor, this.stringFormat, 2);
			}
		}

		/// <summary>
		/// Created once in the constructor and reused by every Draw call.
		/// </summary>
		private StringFormat stringFormat;

		private bool isActive;

		private WidgetState state;

		/// <summary>
		/// Each color field below is paired with the brush or pen that its property setter builds
		/// from it; Draw passes the background brushes and border pens, and the colors themselves
		/// for the text.
		/// </summary>
		private Color textColorNormal;

		private Brush textBrushNormal;

		private Color textColorHovered;

		private Brush textBrushHovered;

		private Color activeTextColorNormal;

		private Brush activeTextBrushNormal;

		private Color activeTextColorHovered;

		private Brush activeTextBrushHovered;

		private Color clickedTextColor;

		private Brush clickedTextBrush;

		private Color backgroundColorNormal;

		private Brush backgroundBrushNormal;

		private Color backgroundColorHovered;

		private Brush backgroundBrushHovered;

		private Color activeBackgroundColorNormal;

		private Brush activeBackgroundBrushNormal;

		private Color activeBackgroundColorHovered;

		private Brush activeBackgroundBrushHovered;

		private Color clickedBackgroundColor;

		private Brush clickedBackgroundBrush;

		private Color borderColorNormal;

		private Pen borderPenNormal;

		private Color borderColorHovered;

		private Pen borderPenHovered;

		private Color activeBorderColorNormal;

		private Pen activeBorderPenNormal;

		private Color activeBorderColorHovered;

		private Pen activeBorderPenHovered;

		private Color clickedBorderColor;

		private Pen clickedBorderPen;
	}
}
