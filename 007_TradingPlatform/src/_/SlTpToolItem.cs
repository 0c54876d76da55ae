/*
 * Adds take-profit and stop-loss buttons to a scalper tool item. While the item is hovered, no
 * drag price is set and the painting variables' 낒냶냧 is default, TP and SL squares are drawn beside
 * the body before the base paint. The point-taking 낿 returns the mode object a subclass supplies
 * when the point lies within one body height above or below the body. 낒 claims those bands inside
 * the button column. Buy items put TP above and SL below; other sides mirror this on the right
 * edge.
 */
using System.Drawing;

namespace 넎
{
	abstract class SlTpToolItem : 냣.ScalperToolItem
	{
		protected StringFormat centeredFormat;

		/// <summary>
		/// Each button is offered only when it is allowed and not already present; drawing and
		/// selection both check this pair.
		/// </summary>
		protected abstract bool AllowTP { get; }
		protected abstract bool AllowSL { get; }
		protected abstract bool AlreadyHasTp { get; }
		protected abstract bool AlreadyHasSl { get; }

		protected abstract 난.VisibleObject SelectionStopLossMode();
		protected abstract 난.VisibleObject SelectionTakeProfitMode();

		public SlTpToolItem(TradingObjectsRendererBase renderer)
			: base(renderer)
		{
		}

		public override void OnThemeChanged()
		{
			base.OnThemeChanged();
			// Created here alongside the base brushes, so the TP and SL labels are centred in
			// their squares.
			centeredFormat = new()
			{
				Alignment = StringAlignment.Center,
				LineAlignment = StringAlignment.Center
			};
		}

		public override void 낿(Graphics g, Rectangle bounds, 너.VisibleObjectPaintingVariables lineDrawing)
		{
			if (IsHover)
			{
				// Buttons are hidden while painting variables carry a non-default 낒냶냧 or a drag
				// price is set.
				if (lineDrawing == null || lineDrawing.낒냶냧 == default)
				{
					if (double.IsNaN(CurrentDraggedPrice))
					{
						if (AllowTP && !AlreadyHasTp)
						{
							var takeProfitRect = GetTakeProfitRect(bounds);

							g.FillRectangle(backgroundBrush, takeProfitRect);
							g.DrawRectangle(hoverBorderPen, takeProfitRect);
							g.DrawString(ownerRenderer.낒냩남.TP, TextFont, sideBrush, takeProfitRect, centeredFormat);
						}
						if (AllowSL && !AlreadyHasSl)
						{
							var stopLossRect = GetStopLossRect(bounds);

							g.FillRectangle(backgroundBrush, stopLossRect);
							g.DrawRectangle(hoverBorderPen, stopLossRect);
							g.DrawString(ownerRenderer.낒냩남.SL, TextFont, sideBrush, stopLossRect, centeredFormat);
						}
					}
				}
			}

			// The buttons sit 2 pixels outside the body, so the later base paint does not cover
			// them.
			base.낿(g, bounds, lineDrawing);
		}

		/// <summary>
		/// A band is one body height deep. For example, with Top 100, Height 18 and Bottom 118, Y
		/// 83–99 is above and Y 118–135 is below. The horizontal position is not checked here.
		/// </summary>
		public override 난.VisibleObject 낿(System.Drawing.Point mouseLocation, Rectangle bounds)
		{
			var isAbove = mouseLocation.Y < bounds.Top && bounds.Top - mouseLocation.Y < bounds.Height;
			var isBelow = mouseLocation.Y >= bounds.Bottom && mouseLocation.Y - bounds.Bottom < bounds.Height;

			// Buy maps above to TP and below to SL; every other side reverses the mapping.
			if (ToolSide == TradingPlatform.BusinessLayer.Side.Buy)
			{
				if (isAbove)
				{
					if (AllowTP && !AlreadyHasTp)
					{
						return SelectionTakeProfitMode();
					}
				}
				else if (isBelow)
				{
					if (AllowSL && !AlreadyHasSl)
					{
						return SelectionStopLossMode();
					}
				}
			}
			else
			{
				if (isAbove)
				{
					if (AllowSL && !AlreadyHasSl)
					{
						return SelectionStopLossMode();
					}
				}
				else if (isBelow)
				{
					if (AllowTP && !AlreadyHasTp)
					{
						return SelectionTakeProfitMode();
					}
				}
			}

			// Points outside both bands, or bands whose button is not offered, fall through to the
			// base.
			return base.낿(mouseLocation, bounds);
		}

		/// <summary>
		/// The TP rectangle's X range is used for both bands because both buttons share one column:
		/// bounds.X for Buy and Right minus Height otherwise. The X bounds are exclusive.
		/// </summary>
		public override bool 낒(System.Drawing.Point mouseLocation, Rectangle bounds)
		{
			if (base.낒(mouseLocation, bounds))
			{
				return true;
			}

			if (!ownerRenderer.AllowNewSLTP)
				return false;

			var buttonRect = GetTakeProfitRect(bounds);
			if (mouseLocation.X > buttonRect.Left && mouseLocation.X < buttonRect.Right)
			{
				if (mouseLocation.Y < bounds.Top && bounds.Top - mouseLocation.Y < bounds.Height)
				{
					return true;
				}
				if (mouseLocation.Y >= bounds.Bottom && mouseLocation.Y - bounds.Bottom < bounds.Height)
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// The button is a square whose side equals the body height, placed with a 2-pixel gap.
		/// With bounds (10,100,120,18), Buy gives (10,120,18,18) below and other sides give
		/// (112,80,18,18) above.
		/// </summary>
		private Rectangle GetStopLossRect(Rectangle bounds)
		{
			Rectangle result;
			if (ToolSide == TradingPlatform.BusinessLayer.Side.Buy)
			{
				result = new Rectangle(bounds.X, bounds.Y + bounds.Height + 2, bounds.Height, bounds.Height);
			}
			else
			{
				result = new Rectangle(bounds.Right - bounds.Height, bounds.Y - bounds.Height - 2, bounds.Height, bounds.Height);
			}

			return result;
		}

		/// <summary>
		/// With the same bounds (10,100,120,18), Buy gives (10,80,18,18) above and other sides give
		/// (112,120,18,18) below.
		/// </summary>
		private Rectangle GetTakeProfitRect(Rectangle bounds)
		{

			Rectangle result;
			if (ToolSide == TradingPlatform.BusinessLayer.Side.Buy)
			{
				result = new Rectangle(bounds.X, bounds.Y - bounds.Height - 2, bounds.Height, bounds.Height);
			}
			else
			{
				result = new Rectangle(bounds.Right - bounds.Height, bounds.Y + bounds.Height + 2, bounds.Height, bounds.Height);
			}

			return result;
		}
	}
}
