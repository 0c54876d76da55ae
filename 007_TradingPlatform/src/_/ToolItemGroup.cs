/*
 * Holds several tool items of type T1 as one group drawn as a single row with an arrow, and can
 * paint the members as stacked rows. The group's side, Count and GetItem come from the member
 * list. The single-argument 낿 and 낒 add or remove a member and return whichever object should
 * stand in place of the group afterwards. Theme changes are passed on to every member.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace 넎
{
	abstract class ToolItemGroup<T1> : 냣.ScalperToolItem where T1 : 냣.ScalperToolItem
	{
		protected readonly List<T1> items;

		/// <summary>
		/// Returns null when the group holds both Buy and Sell, or neither.
		/// </summary>
		override internal Side? ToolSide
		{
			get
			{
                bool anyBuy = items.Any(t => t.ToolSide == Side.Buy);
                bool anySell = items.Any(t => t.ToolSide == Side.Sell);

                if (anyBuy && anySell) return null;
                if (anyBuy) return Side.Buy;
                if (anySell) return Side.Sell;
                return null;
            }
		}

		public override int Count
			=> items.Count;
		public ToolItemGroup(TradingObjectsRendererBase cvRenderer)
			: base(cvRenderer)
		{
			// The list is assigned before OnThemeChanged because the override loops over items.
			items = new List<T1>();

			OnThemeChanged();
		}

		/// <summary>
		/// Each member gets the font and a rowHeight slice stacked downward. For example, with Top
		/// 50 and rows of 18, the slices start at 50, 68 and 86.
		/// </summary>
		public override void DrawItems(Graphics p, Rectangle bounds, int rowHeight, 너.VisibleObjectPaintingVariables e, Font y)
		{
			int iTop = bounds.Top;
			foreach (var toolData in items)
			{
				var rect = new Rectangle(bounds.Left, iTop, bounds.Width, rowHeight);
				toolData.TextFont = y;
				toolData.낿(p, rect, e);

				iTop += rowHeight;
			}
		}

		protected override void 낿(Rectangle bounds)
		{
			var tr = new Rectangle(bounds.X, bounds.Y, bounds.Width, bounds.Height);
			bodyBounds = tr;
			var floatyBitsWidth = tr.Width;

			// A 12-pixel arrow strip is reserved on the right and the text width shrinks to match.
			// For example, width 100 leaves 88 pixels of text starting at Left+1.
			ArrowRect = new Rectangle(tr.Right - 12, tr.Y, 12, tr.Height);

			floatyBitsWidth -= ArrowRect.Width;

			var adjustedX = tr.Left + 1;
			textBounds = new Rectangle(adjustedX, tr.Y, Math.Max(0, floatyBitsWidth), tr.Height);

			UpdateHoveredArrow(mousePoint);
		}

		public override 난.VisibleObject 낿(난.VisibleObject tool)
		{
			// Any tool that is not a T1 produces a new 냣넆. It is given that tool and then each
			// member, and it is returned in place of this group.
			if (tool is not T1 item)
			{
				var combined = new 냣.냣넆(ownerRenderer);
				combined.낿(tool);
				foreach (var item2 in items)
				{
					combined.낿(item2);
				}
				return combined;
			}
			else if (item != null && !items.Contains(item) && !items.Any(t => t.Id == tool.Id))
			{
				items.Add(tool as T1);
			}

			return this;
		}

		public override 난.VisibleObject 낒(난.VisibleObject tool)
		{
			if (tool is T1 part)
			{
				items.Remove(part);
			}

			// More than one remaining member keeps the group. One member dissolves the group and
			// hands back that member, and none dissolves it and returns null.
			if (items.Count > 1)
			{
				return this;
			}
			else if (items.Count == 1)
			{
				Dissolved?.Invoke();
				return items.First();
			}

			Dissolved?.Invoke();

			return null;
		}

		public override 난.VisibleObject 낿(System.Drawing.Point mouseLocation, int rowHeight)
		{
			// Only a point on the arrow strip selects the group.
			if (ArrowRect.Contains(mouseLocation))
			{
				return this;
			}

			return null;
		}

		public override 난.VisibleObject GetItem(int index)
		{
			// An index outside the list makes List throw ArgumentOutOfRangeException.
			return items[index];
		}

		public override void OnThemeChanged()
		{
			base.OnThemeChanged();

			// An exception from any member ends the loop and is logged at Error level rather than
			// thrown.
			try
			{
				foreach (var item in items)
				{
					item.OnThemeChanged();
				}
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}
	}
}
