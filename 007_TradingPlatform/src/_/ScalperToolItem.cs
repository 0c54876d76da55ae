/*
 * Draws one scalper tool item as a filled, bordered box with optional text and an arrow glyph, and
 * builds its brushes and pens from the owner renderer's side colours. Each paint runs the base
 * paint and then recomputes layout through the protected 낿(bounds). It then picks the normal or
 * hover brush and a solid or dashed pen, and draws the body, the hovered-arrow highlight, the text
 * and the arrow in that order. The paint path relies on the brushes and pens that OnThemeChanged
 * creates. Subclasses change Count, ToolInfoText, DrawArrow, DrawItems and GetItem; the defaults
 * describe a single item with no text.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Scalper;

namespace 냣
{
	abstract class ScalperToolItem : 난.VisibleObject
	{
		protected const int ButtonWidth = 18;
		protected const int ButtonHeight = 18;

		/// <summary>
		/// Invoked by ToolItemGroup's removal method when the group drops to one member or none.
		/// </summary>
		public Action Dissolved;

		/// <summary>
		/// This class's own layout never assigns it. While it is empty, DrawArrow draws nothing and
		/// UpdateHoveredArrow never marks a hover.
		/// </summary>
		public Rectangle ArrowRect;
		protected Rectangle textBounds;
		protected Rectangle bodyBounds;
		/// <summary>
		/// Equals ArrowRect while the mouse is inside it and is empty otherwise. A non-empty value
		/// stops the body from taking its hover colours.
		/// </summary>
		protected Rectangle hoveredArrowRect;

		protected Pen borderPen;
		protected Pen hoverBorderPen;
		Pen pendingBorderPen;
		protected Pen pendingHoverBorderPen;

		protected SolidBrush arrowBrush;
		protected SolidBrush hoverArrowBrush;
		protected Brush backgroundBrush;

		/// <summary>
		/// Number of items this object stands for; groups return their member count.
		/// </summary>
		public virtual int Count
			=> 1;
		protected virtual IEnumerable<TextComponent> ToolInfoText
			=> Array.Empty<TextComponent>();

		public ScalperToolItem(TradingObjectsRendererBase renderer)
			: base(renderer)
		{
		}

		/// <summary>
		/// The body takes the full bounds, and the text area starts 1 pixel to the right with the
		/// same width. For example, bounds (10,20,100,18) give textBounds (11,20,100,18).
		/// </summary>
		protected override void 낿(Rectangle bounds)
		{
			base.낿(bounds);

			var tr = new Rectangle(bounds.X, bounds.Y, bounds.Width, bounds.Height);
			bodyBounds = tr;
			var floatyBitsWidth = tr.Width;

			var adjustedX = tr.Left + 1;
			textBounds = new Rectangle(adjustedX, tr.Y, Math.Max(0, floatyBitsWidth), tr.Height);

			// Runs after layout, so the hover test uses the freshly placed ArrowRect.
			UpdateHoveredArrow(mousePoint);
		}

		public override void 낿(Graphics gGraph, Rectangle bounds, 너.VisibleObjectPaintingVariables lineDrawing)
		{
			base.낿(gGraph, bounds, lineDrawing);

			낿(bounds);

			Pen pen;
			Brush brush;
			// Body hover colours apply only when the mouse is not over the arrow, so hovering the
			// arrow highlights just the arrow.
			if (IsHover && hoveredArrowRect.IsEmpty)
			{
				brush = hoverBrush;
				pen = PendingModify ? pendingHoverBorderPen : hoverBorderPen;
			}
			else
			{
				brush = normalBrush;
				pen = PendingModify ? pendingBorderPen : borderPen;
			}

			// The background goes down first so that a translucent side brush blends with the
			// renderer's back colour.
			gGraph.FillRectangle(backgroundBrush, bodyBounds);
			gGraph.FillRectangle(brush, bodyBounds);
			gGraph.DrawRectangle(pen, bodyBounds);
			if (!hoveredArrowRect.IsEmpty)
			{
				gGraph.FillRectangle(hoverBrush, hoveredArrowRect);
			}

			var infoTexts = ToolInfoText;
			// Text is drawn only when the text area is wider than 8 pixels and at least one
			// component exists.
			if (!textBounds.IsEmpty && textBounds.Width > 8 && infoTexts.Any())
			{
				var textRect = textBounds;

				// With two or more levels, the text is split into two half-height rows in a font
				// one unit smaller. Level 0 goes on top and every other level goes below. For
				// example, a height of 18 gives 9-pixel rows at Y+1 and Y+10.
				var levels = infoTexts.GroupBy(t => t.VerticalLevel).Count();
				if (levels > 1)
				{
					var smallFont = new Font(
						TextFont.FontFamily,
						TextFont.Size - 1.0f,
						TextFont.Style,
						TextFont.Unit
					);

					textRect.Height = bounds.Height / 2;
					textRect.Y += 1;
					DrawText(gGraph, infoTexts.Where(t => t.VerticalLevel == 0), textRect, smallFont);

					textRect.Y += textRect.Height;
					DrawText(gGraph, infoTexts.Where(t => t.VerticalLevel != 0), textRect, smallFont);
				}
				else
				{
					DrawText(gGraph, infoTexts, textRect, TextFont);
				}
			}

			DrawArrow(gGraph);
		}

		/// <summary>
		/// Components are sorted by ascending ShowPriority, and the lowest is dropped while their
		/// summed measured width exceeds the width minus 5. For example, width 100 with widths 40,
		/// 35 and 30 gives a sum of 105, which is above 95, so the 40 is dropped; 65 then fits. At
		/// least one component always stays.
		/// </summary>
		void DrawText(Graphics g, IEnumerable<TextComponent> texts, Rectangle bounds, Font font)
		{
			IEnumerable<TextComponent> visible = texts.OrderBy(t => t.ShowPriority);

			while (visible.Count() > 1 && visible.Sum(t => g.MeasureString(t.Text, font).Width) - bounds.Width > -5)
			{
				visible = visible.Skip(1);
			}


			// A lone survivor is drawn into the whole bounds with stringFormat.
			if (visible.Count() == 1)
			{
				var row = visible.First();
				g.DrawString(row.Text, font, sideBrush, bounds, stringFormat);
				return;
			}

			// Several survivors are laid left to right in PositionIndex order.
			visible = visible.OrderBy(t => t.PositionIndex);
			int floatyBits = bounds.Left;
			foreach (var row in visible)
			{
				// Spaces are swapped for dots before measuring so that they count toward the
				// width; 3 pixels are then trimmed from the result.
				var width = (int)g.MeasureString(row.Text.Replace(' ', '.'), font).Width - 3;
				var bit = new Rectangle(floatyBits, bounds.Y, width, bounds.Height);
				floatyBits += bit.Width;

				// The text is placed at the vertical centre plus 1 pixel, using the component's
				// own brush when it has one.
				g.DrawString(row.Text, font, row.TextBrush ?? sideBrush, bit.Left, (int)(bit.Top + bit.Height / 2.0) + 1, stringFormat);
				// A separator adds a 5-pixel gap before the next component.
				if (row.Separator)
				{
					floatyBits += 5;
				}
			}
		}

		protected virtual void DrawArrow(Graphics gGraph)
		{
			if (!ArrowRect.IsEmpty)
			{
				var arrowsStroked = IsHover ? hoverArrowBrush : arrowBrush;

				// The glyph starts 5 pixels left of ArrowRect and is vertically centred plus 1
				// pixel; the hover brush is used while the item is hovered.
				gGraph.DrawString(g.qf.냣냢(), iconFont, arrowsStroked, ArrowRect.Left - 5, ArrowRect.Y + (ArrowRect.Height - iconFont.Height) / 2 + 1);
			}
		}

		public virtual void UpdateState() { }
		public virtual void DrawItems(Graphics g, Rectangle b, int rowHeight, 너.VisibleObjectPaintingVariables d, Font e) { }

		/// <summary>
		/// Single items have no members, so the default is null.
		/// </summary>
		public virtual 난.VisibleObject GetItem(int index)
		{
			return null;
		}

		public override void OnThemeChanged()
		{
			base.OnThemeChanged();

			backgroundBrush = new SolidBrush(ownerRenderer.BackColor);

			// Buy and Sell each select their own renderer colour pair, and any other side uses a
			// third. Color2 fills the body and Color1 colours the arrow. A missing pair yields
			// Color.Empty, which has zero alpha.
			var sideColor = ToolSide switch
			{
				TradingPlatform.BusinessLayer.Side.Buy => ownerRenderer.낒냩냄?.Color2 ?? System.Drawing.Color.Empty,
				TradingPlatform.BusinessLayer.Side.Sell => ownerRenderer.낒냩냋?.Color2 ?? System.Drawing.Color.Empty,
				_ => ownerRenderer.낒냩낟?.Color2 ?? System.Drawing.Color.Empty
			};
			var closeSideColor = ToolSide switch
			{
				TradingPlatform.BusinessLayer.Side.Buy => ownerRenderer.낒냩냄?.Color1 ?? System.Drawing.Color.Empty,
				TradingPlatform.BusinessLayer.Side.Sell => ownerRenderer.낒냩냋?.Color1 ?? System.Drawing.Color.Empty,
				_ => ownerRenderer.낒냩낟?.Color1 ?? System.Drawing.Color.Empty
			};

			normalBrush = new SolidBrush(sideColor);

			System.Drawing.Color hoverColor;
			System.Drawing.Color borderColor;

			// Translucent colours grow more opaque and opaque colours grow lighter. For example,
			// alpha 100 gives hover 125 and border 150, while alpha 255 gives 230 and 205.
			if (sideColor.A < 200)
			{
				hoverColor = Color.FromArgb(Math.Min(255, sideColor.A + 25), sideColor);
				borderColor = Color.FromArgb(Math.Min(255, sideColor.A + 50), sideColor);
			}
			else
			{
				hoverColor = Color.FromArgb(Math.Max(0, sideColor.A - 25), sideColor);
				borderColor = Color.FromArgb(Math.Max(0, sideColor.A - 50), sideColor);
			}

			hoverBrush = new SolidBrush(hoverColor);

			// Inset alignment keeps the solid border inside bodyBounds. The dashed pending pens
			// mark a pending modification.
			borderPen = new Pen(borderColor)
			{
				Alignment = PenAlignment.Inset
			};
			hoverBorderPen = new Pen(sideColor)
			{
				Alignment = PenAlignment.Inset
			};

			pendingBorderPen = new Pen(borderColor)
			{
				DashStyle = DashStyle.Dash,
			};
			pendingHoverBorderPen = new Pen(sideColor)
			{
				DashStyle = DashStyle.Dash
			};

			arrowBrush = new SolidBrush(closeSideColor);
			hoverArrowBrush = new SolidBrush(closeSideColor);
		}

		/// <summary>
		/// The hover is cleared first, so it only survives when the point is inside ArrowRect. A
		/// (0,0) point counts as no mouse.
		/// </summary>
		public void UpdateHoveredArrow(System.Drawing.Point mouseLocation)
		{
			hoveredArrowRect = Rectangle.Empty;

			if (mouseLocation.IsEmpty)
			{
				return;
			}

			if (ArrowRect.Contains(mouseLocation))
			{
				hoveredArrowRect = ArrowRect;
			}
		}
	}
}
