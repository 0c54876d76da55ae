/*
 * Draws a non-interactive text label as a rounded rectangle, with its position and width taken
 * from ChartWidget layout. The color setters rebuild their brush or pen only when the color
 * changes. ApplyTheme runs from the constructor and fills the colors from the selected theme.
 */
using System.Drawing;
using ChartWidgets;
using Localization;
using DrawingHelpers;
using TradingPlatform.PresentationLayer.Plugins;

namespace ChartControls
{
	internal class ChartLabel : ChartWidget
	{
		public bool IsVisible
		{
			get
			{
				return this.isVisible;
			}
			set
			{
				this.isVisible = value;
			}
		}

		public Color TextColor
		{
			get
			{
				return this.textColor;
			}
			set
			{
				if (this.textColor.Equals(value))
				{
					return;
				}
				this.textColor = value;
				this.textBrush = new SolidBrush(value);
			}
		}

		public Color BorderColor
		{
			get
			{
				return this.borderColor;
			}
			set
			{
				if (this.borderColor.Equals(value))
				{
					return;
				}
				this.borderColor = value;
				this.borderPen = new Pen(value);
			}
		}

		public Color BackgroundColor
		{
			get
			{
				return this.backgroundColor;
			}
			set
			{
				if (this.backgroundColor.Equals(value))
				{
					return;
				}
				this.backgroundColor = value;
				this.backgroundBrush = new SolidBrush(value);
			}
		}

		public ChartLabel()
		{
			this.stringFormat = new StringFormat
			{
				LineAlignment = StringAlignment.Center,
				Alignment = StringAlignment.Center
			};
			this.ApplyTheme();
		}

		/// <summary>
		/// Overload for callers that choose the font, text color and background on each call; the
		/// border pen and the centered format still come from the label itself.
		/// </summary>
		public void Draw(Graphics graphics, int x, int y, Font font, Color textColor, Brush backgroundBrush)
		{
			this.UpdateLayout(graphics, x, y);
			GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, this.ClientRectangle, 5, this.Text, backgroundBrush, textColor, this.borderPen, false, this.stringFormat, font, false, false, 2);
		}

		/// <summary>
		/// Themed variant that uses the label's own font, text color and background brush.
		/// </summary>
		public override void Draw(Graphics graphics, int x, int y)
		{
			this.UpdateLayout(graphics, x, y);
			GraphicsDrawingExtensions.DrawRoundedRectangle(graphics, this.ClientRectangle, 5, this.Text, this.backgroundBrush, this.TextColor, this.borderPen, false, this.stringFormat, this.Font, false, false, 2);
		}

		/// <summary>
		/// The border and the background both take the secondary back color, so the border is not
		/// set apart from the fill.
		/// </summary>
		public override void ApplyTheme()
		{
			this.Font = new Font(Strings.FontName(), 10f);
			this.TextColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
			this.BorderColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			this.BackgroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
		}

		private StringFormat stringFormat;

		private bool isVisible;

		private Color textColor;

		private Brush textBrush;

		private Color borderColor;

		private Pen borderPen;

		private Color backgroundColor;

		private Brush backgroundBrush;
	}
}
