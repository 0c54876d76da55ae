/*
 * Base for every drawable scalper object: keeps hover state, drag prices, a fake flag and theme
 * fonts and brushes. Create maps a trading object and its parent to the matching tool subclass.
 * Painting, layout and hit testing are virtual hooks that subclasses refine. Objects can be
 * linked, which shares hover state, and Dispose removes the object from its partners' sets.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.PresentationLayer.Plugins;
using 냤;

namespace 난
{
	internal abstract class VisibleObject : IThemeChanged, IDisposable
	{
		protected const string ConfirmOrderPlacement = "ConfirmOrderPlacement";

		protected const string ConfirmOrderPositionModification = "ConfirmOrderPositionModification";

		protected const string ConfirmOrderCancellation = "ConfirmOrderCancellation";

		private bool isHover;

		private bool pendingModify;

		protected SolidBrush normalBrush;

		protected SolidBrush hoverBrush;

		protected SolidBrush sideBrush;

		protected TradingObjectsRendererBase ownerRenderer;

		private double currentDraggedPrice;

		private double parentDraggedPrice;

		private bool fake;

		public readonly ICollection<VisibleObject> LinkedObjects;

		public readonly ICollection<VisibleObject> ChildObjects;

		protected Point mousePoint;

		public Font TextFont;

		protected Font iconFont;

		protected StringFormat stringFormat;

		internal abstract Side? ToolSide { get; }

		public virtual string Id => null;

		public virtual bool IsHover
		{
			get
			{
				return isHover;
			}
			set
			{
				// Propagating only on a real change stops endless recursion between objects linked
				// both ways.
				if (isHover != value)
				{
					isHover = value;
					foreach (VisibleObject item in LinkedObjects)
					{
						item.IsHover = isHover;
					}
				}
			}
		}

		public bool PendingModify
		{
			get
			{
				return pendingModify;
			}
			protected set
			{
				pendingModify = value;
			}
		}

		public virtual bool AllowDrag => false;

		public virtual bool AllowClose => true;

		/// <summary>
		/// NaN means no drag price is set.
		/// </summary>
		public virtual double CurrentDraggedPrice
		{
			get
			{
				return currentDraggedPrice;
			}
			set
			{
				currentDraggedPrice = value;
			}
		}

		public double ParentDraggedPrice
		{
			get
			{
				return parentDraggedPrice;
			}
			internal set
			{
				parentDraggedPrice = value;
			}
		}

		public bool Fake
		{
			get
			{
				return fake;
			}
			set
			{
				fake = value;
			}
		}

		public virtual double ValidPrice => double.NaN;

		public VisibleObject(TradingObjectsRendererBase owner)
		{
			ownerRenderer = owner;
			CurrentDraggedPrice = double.NaN;
			ParentDraggedPrice = double.NaN;
			LinkedObjects = new HashSet<VisibleObject>();
			ChildObjects = new HashSet<VisibleObject>();
		}

		protected virtual void 낿(Rectangle bounds)
		{
		}

		/// <summary>
		/// The base painting step only runs layout for the given bounds.
		/// </summary>
		public virtual void 낿(Graphics graphics, Rectangle bounds, 너.VisibleObjectPaintingVariables context)
		{
			this.낿(bounds);
		}

		public virtual void OnThemeChanged()
		{
			// Text uses a 10 px font; icons use a 16 px icon font with no-wrap, ellipsis-trimmed,
			// vertically centered text.
			TextFont = new Font(g.qf.낒넏(), 10f, GraphicsUnit.Pixel);
			iconFont = new Font(TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.IconsFont10.FontFamily, 16f, FontStyle.Regular, GraphicsUnit.Pixel);
			stringFormat = new StringFormat
			{
				Alignment = StringAlignment.Near,
				LineAlignment = StringAlignment.Center,
				Trimming = StringTrimming.EllipsisCharacter,
				FormatFlags = StringFormatFlags.NoWrap
			};
			// Chooses the side's Color1, or the neutral palette when the side is null.
			Color baseColor = ToolSide switch
			{
				Side.Buy => ownerRenderer.낒냩냄?.Color1 ?? Color.Empty, 
				Side.Sell => ownerRenderer.낒냩냋?.Color1 ?? Color.Empty, 
				_ => ownerRenderer.낒냩낟?.Color1 ?? Color.Empty, 
			};
			sideBrush = new SolidBrush(baseColor);
		}

		public virtual VisibleObject 낿(VisibleObject tool)
		{
			return tool;
		}

		public virtual VisibleObject 낒(VisibleObject tool)
		{
			// Two objects with null Ids also match, so this also returns null for them.
			if (tool.Id == Id)
			{
				return null;
			}
			return this;
		}

		public static VisibleObject Create(ITradingObject tradingObject, ITradingObject parent, TradingObjectsRendererBase owner)
		{
			VisibleObject result = null;
			if (tradingObject is Position)
			{
				// Any position becomes a position tool, regardless of parent.
				result = new ScalperPositionTool(tradingObject as Position, owner);
			}
			else if (tradingObject is IOrder order)
			{
				if (parent is Position)
				{
					// With a position parent, only Limit behaviour gives a take-profit tool; stop
					// and every other behaviour give a stop-loss tool.
					if (order.OrderType.Behavior == OrderTypeBehavior.Limit)
					{
						return new ScalperTakeProfitTool(order, parent, owner, 0);
					}
					return new ScalperStopLossTool(order, parent, owner, 0);
				}
				// Orders that carry a PositionId but have no position parent fall through and
				// return null, as do other object types.
				if (string.IsNullOrEmpty(order.PositionId))
				{
					result = (order is LocalOrder) ? new ScalperLocalOrderTool(order, owner) : new ScalperOrderTool(order, owner);
				}
			}
			return result;
		}

		public virtual void 낿()
		{
		}

		public virtual void 냎()
		{
		}

		public virtual VisibleObject 낿(Point point, int index)
		{
			return null;
		}

		public virtual bool 낿(Point point)
		{
			// Stores the pointer for later layout and reports no change.
			mousePoint = point;
			return false;
		}

		public virtual VisibleObject 낿(Point point, Rectangle bounds)
		{
			if (!bounds.Contains(point))
			{
				return null;
			}
			return this;
		}

		public virtual bool 낒(Point point, Rectangle bounds)
		{
			return bounds.Contains(point);
		}

		public virtual bool 낿(double price)
		{
			return true;
		}

		public virtual void Dispose()
		{
			// Removes this object from each partner's set but leaves its own sets filled.
			if (LinkedObjects != null)
			{
				foreach (VisibleObject item in LinkedObjects)
				{
					item.LinkedObjects.Remove(this);
				}
			}
			if (ChildObjects != null)
			{
				foreach (VisibleObject item2 in ChildObjects)
				{
					item2.ChildObjects.Remove(this);
				}
			}
		}
	}
}
