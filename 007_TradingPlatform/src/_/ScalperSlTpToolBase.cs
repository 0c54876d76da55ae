/*
 * Draws and controls a scalper tool tied to a parent order or position, usually with its own order
 * too. The parent is kept three ways: as a generic trading object, as an order and as a position.
 * Side, quantity, Id and price fall back from the tool's own order to that parent. Layout reserves
 * a square arrow cell when trailing is allowed or active, and theme changes rebuild the brushes
 * for that cell from the side's palette. A confirmation answer either sends the pending place or
 * modify request on a background task or runs the 낒냁냩 callback, which also runs when the request
 * fails.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace 냤
{
	internal abstract class ScalperSlTpToolBase : ScalperOrderTool
	{
		/// <summary>
		/// Only a value above 0 is appended to the synthesized Id, so index 0 and index 1 give
		/// different Ids.
		/// </summary>
		private int sltpHolderIndex;

		protected string 낒냁냁;

		private ITradingObject parentOrderPositionBase;

		private IOrder parentOrder;

		private Position parentPosition;

		/// <summary>
		/// Called directly by both the decline path and the failed-submit path, so a subclass has
		/// to assign it before either runs.
		/// </summary>
		protected Action 낒냁냩;

		/// <summary>
		/// Alpha-150 arrow brush, used when the tool is not hovered.
		/// </summary>
		protected SolidBrush 낒냁냗;

		/// <summary>
		/// Full-opacity arrow brush, used while the tool is hovered.
		/// </summary>
		protected SolidBrush 낒냁냿;

		protected abstract bool IsTrailingStop { get; }

		protected abstract bool AllowTrailingStop { get; }

		protected override bool AllowSL => false;

		protected override bool AllowTP => false;

		protected int SLTPHolderIndex
		{
			get
			{
				return sltpHolderIndex;
			}
			set
			{
				sltpHolderIndex = value;
			}
		}

		public override bool AllowClose
		{
			get
			{
				// Closing needs mouse trading on and a real (non-fake) tool.
				if (!ownerRenderer.IsMouseTraidingOn)
				{
					return false;
				}
				if (Fake)
				{
					return false;
				}
				AllowedResult allowedResult;
				// With no own order, the check runs against the parent order's account, symbol and
				// type, so a tool on a position parent cannot be closed.
				if (base.Order == null)
				{
					if (ParentOrder == null)
					{
						return false;
					}
					// A parent with several stop-loss or take-profit items is refused, since one
					// tool cannot stand for all of them.
					if (ParentOrder.StopLossItems.Length > 1 || ParentOrder.TakeProfitItems.Length > 1)
					{
						return false;
					}
					allowedResult = Core.Instance.RulesManager.IsAllowed(g.qf.낤넌(), ((ITradingObject)ParentOrder).Account, ((ITradingObject)ParentOrder).Symbol, ParentOrder.OrderType);
				}
				else
				{
					TradingOperationParameters parameters = new TradingOperationParameters
					{
						Order = base.Order
					};
					allowedResult = TradingOperations.IsAllowed(TradingOperation.ModifyOrder, parameters);
				}
				return allowedResult.Status == TradingOperationStatus.Allowed;
			}
		}

		public override bool AllowDrag
		{
			get
			{
				if (!ownerRenderer.IsMouseTraidingOn)
				{
					return false;
				}
				if (Fake)
				{
					return true;
				}
				AllowedResult allowedResult = null;
				// Prefers the tool's own order and falls back to the parent order.
				IOrder order = (base.Order as IOrder) ?? ParentOrder;
				if (order != null)
				{
					if (order.StopLossItems.Length > 1 || order.TakeProfitItems.Length > 1)
					{
						return false;
					}
					allowedResult = Core.Instance.RulesManager.IsAllowed(g.qf.낤넌(), ((ITradingObject)order).Account, ((ITradingObject)order).Symbol, order.OrderType);
				}
				// Stays null when neither order exists, for example with a position parent, so
				// dragging is refused.
				if (allowedResult == null)
				{
					return false;
				}
				return allowedResult.Status == TradingOperationStatus.Allowed;
			}
		}

		public override string Id
		{
			get
			{
				string text = ((ITradingObject)base.Order)?.Id;
				// With no own order, the Id is built from parent Id, separator, 낒냁냁 and index; for
				// parent "123", 낒냁냁 "A" and index 2 it is "123", separator, then "A2".
				if (text == null)
				{
					string id = ParentOrderPositionBase.Id;
					string obj = 낒냁냁;
					text = id + g.qf.넌냷() + obj + ((SLTPHolderIndex > 0) ? SLTPHolderIndex.ToString() : string.Empty);
				}
				return text;
			}
		}

		internal override Side? ToolSide
		{
			get
			{
				if (base.Order != null)
				{
					return ((ITradingObject)base.Order).Side;
				}
				// Without its own order, the tool takes the side opposite its parent: a Buy parent
				// gives Sell and a Sell parent gives Buy.
				if (ParentOrder != null)
				{
					return ((ITradingObject)ParentOrder).Side switch
					{
						Side.Buy => Side.Sell, 
						Side.Sell => Side.Buy, 
						_ => null, 
					};
				}

				if (ParentPosition != null)
				{
					return ParentPosition.Side switch
					{
						Side.Buy => Side.Sell, 
						Side.Sell => Side.Buy, 
						_ => null, 
					};
				}

				_ = Fake;
				// Null makes OnThemeChanged use the neutral palette.
				return null;
			}
		}

		protected ITradingObject ParentOrderPositionBase
		{
			get
			{
				return parentOrderPositionBase;
			}
			private set
			{
				parentOrderPositionBase = value;
			}
		}

		protected IOrder ParentOrder
		{
			get
			{
				return parentOrder;
			}
			private set
			{
				parentOrder = value;
			}
		}

		protected Position ParentPosition
		{
			get
			{
				return parentPosition;
			}
			private set
			{
				parentPosition = value;
			}
		}

		/// <summary>
		/// NaN with no parent order; stop and stop-limit orders use the trigger price; other orders
		/// use Price, then Last, then Bid for a buy or Ask for a sell while each is NaN.
		/// </summary>
		protected double ParentOrderPrice
		{
			get
			{
				if (ParentOrder == null)
				{
					return double.NaN;
				}
				OrderTypeBehavior? behavior = ParentOrder.OrderType?.Behavior;
				if (behavior == OrderTypeBehavior.Stop || behavior == OrderTypeBehavior.StopLimit)
				{
					return ParentOrder.TriggerPrice;
				}
				double num2 = ParentOrder.Price;
				if (double.IsNaN(num2))
				{
					num2 = ((ITradingObject)ParentOrder).Symbol.Last;
					if (double.IsNaN(num2))
					{
						num2 = ((((ITradingObject)ParentOrder).Side == Side.Buy) ? ((ITradingObject)ParentOrder).Symbol.Bid : ((ITradingObject)ParentOrder).Symbol.Ask);
					}
				}
				return num2;
			}
		}

		/// <summary>
		/// Remaining quantity of the own order, else the parent order, else 0.
		/// </summary>
		public override double OrderQty => ((base.Order as IOrder) ?? ParentOrder)?.RemainingQuantity ?? 0.0;

		public ScalperSlTpToolBase(IOrder order, ITradingObject parent, TradingObjectsRendererBase owner, int holderIndex = 0)
			: base(order, owner)
		{
			ParentOrderPositionBase = parent;
			ParentOrder = parent as IOrder;
			ParentPosition = parent as Position;
			SLTPHolderIndex = holderIndex;
			// NaN marks that no drag is in progress.
			CurrentDraggedPrice = double.NaN;
		}

		protected override void 낿(Rectangle bounds)
		{
			Rectangle rectangle = new Rectangle(bounds.X, bounds.Y, bounds.Width, bounds.Height);
			bodyBounds = rectangle;
			int num = rectangle.Width;
			int left = rectangle.Left + 1;
			if (AllowTrailingStop || IsTrailingStop)
			{
				// For bounds 200×20, the arrow is the 20×20 square at the right edge and the text
				// gets 180 px from Left+1; Math.Max keeps the text width at 0 or more when bounds
				// are narrower than high.
				ArrowRect = new Rectangle(rectangle.Right - bounds.Height, rectangle.Y, bounds.Height, bounds.Height);
				num -= ArrowRect.Width;
			}
			textBounds = new Rectangle(left, rectangle.Y, Math.Max(0, num), rectangle.Height);
			((냣.IDraggableObject)this).낒(mousePoint);
		}

		protected override void DrawArrow(Graphics graphics)
		{
			// An empty rectangle means layout reserved no arrow cell.
			if (ArrowRect.IsEmpty)
			{
				return;
			}
			if (IsTrailingStop)
			{
				Brush frBrush;
				Brush br;
				// Brush priority: pointer over the arrow cell, then hover over the tool, then
				// normal.
				if (!hoveredArrowRect.IsEmpty)
				{
					frBrush = sideBrush;
					br = hoverBrush;
				}
				else if (IsHover)
				{
					frBrush = 낒냁냿;
					br = hoverBrush;
				}
				else
				{
					frBrush = 낒냁냗;
					br = normalBrush;
				}
				// Insets the fill by 1 px left and right, 2 px top and 1 px bottom.
				Rectangle rect = new Rectangle(ArrowRect.X + 1, ArrowRect.Y + 2, ArrowRect.Width - 2, ArrowRect.Height - 3);
				graphics.FillRectangle(frBrush, rect);
				// The glyph is drawn in black first and then in the state brush on top.
				graphics.DrawString(g.qf.낟낔(), iconFont, Brushes.Black, ArrowRect, centeredFormat);
				graphics.DrawString(g.qf.낟낔(), iconFont, br, ArrowRect, centeredFormat);
			}
			else
			{
				Brush brush;
				if (!hoveredArrowRect.IsEmpty)
				{
					brush = sideBrush;
				}
				else
				{
					brush = (IsHover ? 낒냁냿 : 낒냁냗);
				}
				graphics.DrawString(g.qf.낟낔(), iconFont, brush, ArrowRect, centeredFormat);
			}
		}

		protected void 낿(MessageBoxResult result)
		{
			if (result == MessageBoxResult.Yes)
			{
				// Runs on the thread pool, so the failure callback in SubmitRequest also runs off
				// the calling thread.
				Task.Run(SubmitRequest);
			}
			else
			{
				낒냁냩();
			}
		}

		public override void OnThemeChanged()
		{
			base.OnThemeChanged();
			// Alphas 25, 50, 150 and 255 of the side's Color3 feed the normal, hover, idle-arrow
			// and hover-arrow brushes; a missing palette gives Color.Empty.
			Color baseColor = ToolSide switch
			{
				Side.Buy => ownerRenderer.낒냩냄?.Color3 ?? Color.Empty, 
				Side.Sell => ownerRenderer.낒냩냋?.Color3 ?? Color.Empty, 
				_ => ownerRenderer.낒냩낟?.Color3 ?? Color.Empty, 
			};
			normalBrush = new SolidBrush(Color.FromArgb(25, baseColor));
			hoverBrush = new SolidBrush(Color.FromArgb(50, baseColor));
			낒냁냗 = new SolidBrush(Color.FromArgb(150, baseColor));
			낒냁냿 = new SolidBrush(baseColor);
			borderPen = new Pen(Color.FromArgb(150, baseColor))
			{
				Alignment = PenAlignment.Inset
			};
			hoverBorderPen = new Pen(baseColor)
			{
				Alignment = PenAlignment.Inset
			};
			Color baseColor2;
			switch (ToolSide)
			{
			case Side.Buy:
				baseColor2 = ownerRenderer.낒냩냄?.Color4 ?? Color.Empty;
				break;
			case Side.Sell:
				baseColor2 = ownerRenderer.낒냩냋?.Color4 ?? Color.Empty;
				break;
			default:
				baseColor2 = ownerRenderer.낒냩낟?.Color4 ?? Color.Empty;
				break;
			}
			// Replaces the Color1 sideBrush set by the base call with the side's Color4.
			sideBrush = new SolidBrush(baseColor2);
		}

		private void SubmitRequest()
		{
			// Request type PlaceOrder goes to PlaceOrder; any other type is cast to modify
			// parameters.
			TradingOperationResult tradingOperationResult = ((base.낒낻냜.Type == RequestType.PlaceOrder) ? Core.Instance.PlaceOrder(base.낒낻냜 as PlaceOrderRequestParameters) : Core.Instance.ModifyOrder(base.낒낻냜 as ModifyOrderRequestParameters));
			if (tradingOperationResult.Status == TradingOperationResultStatus.Failure)
			{
				낒냁냩();
			}
		}
	}
}
