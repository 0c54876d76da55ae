/*
 * Base class for chart widgets. It holds text, font, alignment and height, and UpdateLayout
 * computes ClientRectangle from an anchor point. Draw runs UpdateLayout before subclasses paint.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;

namespace ChartWidgets
{
	internal class ChartWidget
	{
		public WidgetAlignment Alignment
		{
			get
			{
				return this.alignment;
			}
			set
			{
				this.alignment = value;
				this.needsMeasure = true;
			}
		}

		public int Height
		{
			get
			{
				return this.height;
			}
			set
			{
				this.height = value;
			}
		}

		public virtual string Text
		{
			get
			{
				return this.text;
			}
			set
			{
				// Skips only when the current text is non-empty and equal, so setting an empty
				// string onto empty text still forces a re-measure.
				if (!string.IsNullOrEmpty(this.text) && this.text.Equals(value))
				{
					return;
				}
				this.text = value;
				this.needsMeasure = true;
			}
		}

		public Font Font
		{
			get
			{
				return this.font;
			}
			set
			{
				this.font = value;
			}
		}

		public Rectangle ClientRectangle
		{
			get
			{
				return this.clientRectangle;
			}
			set
			{
				this.clientRectangle = value;
			}
		}

		public virtual void UpdateLayout(Graphics graphics, int x, int y)
		{
			// With Right or Center alignment the stored X is the shifted one. Because the measured
			// width is at least 10, it never equals the anchor x, so the rectangle is rebuilt on
			// every call.
			if (this.ClientRectangle.Location.X.Equals(x) && this.ClientRectangle.Location.Y.Equals(y) && !this.needsMeasure)
			{
				return;
			}
			int width = this.ClientRectangle.Width;
			if (this.needsMeasure)
			{
				// Truncated measured width plus 10 pixels of padding: a 42.7 measurement gives 52,
				// so Right at x 300 sets X to 248 and Center sets it to 274.
				width = (int)graphics.MeasureString(this.Text, this.Font).Width + 10;
				this.needsMeasure = false;
			}
			switch (this.Alignment)
			{
			case WidgetAlignment.Right:
				x -= width;
				break;
			case WidgetAlignment.Center:
				x -= width / 2;
				break;
			}
			// Height changes take effect only when layout reruns because of a move or a
			// re-measure.
			this.ClientRectangle = new Rectangle
			{
				X = x,
				Y = y,
				Width = width,
				Height = this.Height
			};
		}

		public virtual void ApplyTheme()
		{
		}

		public virtual void Draw(Graphics graphics, int x, int y)
		{
			this.UpdateLayout(graphics, x, y);
		}

		protected virtual bool IsLeftButton(ChartMouseNativeEventArgs e)
		{
			if (((NativeMouseEventArgs)e).Button != NativeMouseButtons.Left)
			{
				((NativeMouseEventArgs)e).Handled = true;
				return false;
			}
			return true;
		}

		private string text;

		private bool needsMeasure = true;

		private WidgetAlignment alignment;

		private int height = 18;

		private Font font;

		private Rectangle clientRectangle;
	}
}
