/*
 * A draggable stop-loss marker on the scalper view, tied to a parent order's stop-loss bracket, to
 * a stand-alone stop order (Order) or to a bare position. ValidPrice, OrderQty and ToolInfoText
 * read the stop's price, size and tick offset from whichever of these exists. When a drag ends
 * (낒), an arrow is clicked (낿(Point, int)) or the marker is closed (낿()), the tool sets
 * PendingModify and builds a modify or place request. It stores the request in 낒낻냜 and asks for
 * confirmation. 낒냁냩 holds the callback that puts the marker back when the price is rejected or an
 * exception is thrown.
 */
namespace 냤;

using System;
using System.Collections.Generic;
using System.Drawing;

using 난;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Scalper;

using 너;

using static 넌;
using 넎;
using static 널;
using static 넓;
using static 넏;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using System.Linq;
using System.Threading.Tasks;


internal class ScalperStopLossTool : ScalperSlTpToolBase
{
	/// <summary>
	/// Takes Order's trigger price first, then the parent's stop-loss holder. An absolute holder is
	/// returned as is. An offset holder is turned into a price against the parent entry, with the
	/// sign flipped for buys: a Buy at 100 with offset 10 calls CalculatePrice(100, -10). Returns
	/// 0.0 when nothing applies, and ToolInfoText treats that as no price.
	/// </summary>
	public override double ValidPrice
	{
		get
		{
			if (Order is not null )
			{
				return Order.TriggerPrice;
			}
			if( ParentOrder != null && ParentOrder.StopLoss is not null )
			{
				SlTpHolder p = ParentOrder.StopLoss;
				// Index 0 and any out-of-range index both fall back to the main StopLoss holder.
				if (SLTPHolderIndex != 0 && SLTPHolderIndex < ParentOrder.StopLossItems.Length)
				{
					p = ParentOrder.StopLossItems[SLTPHolderIndex];

				}
				if( p is not null)
				{
					if (p.PriceMeasurement == PriceMeasurement.Absolute)
					{
						return p.Price;
					}
					Symbol s = ParentOrder.Symbol;
					int dir = ParentOrder.Side == Side.Buy ? -1 : 1;
					return s.CalculatePrice(ParentOrderPrice, dir * p.Price);
				}
			}
			return 0.0;
		}
	}

	/// <summary>
	/// The per-item quantity is used only when there are several stop-loss items and the index is
	/// in range. Otherwise it is the remaining quantity of Order or ParentOrder, or 0 when neither
	/// exists.
	/// </summary>
	public override double OrderQty
	{
		get
		{
			IOrder r = Order ?? ParentOrder;
			if (r is not null && r.StopLossItems.Length > 1 )
			{
				if(SLTPHolderIndex < r.StopLossItems.Length)
				{
					return r.StopLossItems[SLTPHolderIndex].Quantity;
				}
			}
			return r?.RemainingQuantity ?? 0.0;
		}
	}

	public override bool AllowDrag
	{
		get
		{
			bool eh = base.AllowDrag;
			// A trailing bracket on a parent order can be dragged only if the rules manager allows
			// the first trailing order type found. If there is no such type, the base answer
			// stands.
			if (eh && IsTrailingStop && ParentOrder is not null )
			{
				OrderType? type = Core.Instance.OrderTypes.FirstOrDefault(IsTrailingOrderType);
				if(type is not null)
				{
					return Core.Instance.RulesManager.IsAllowed(넓.냓냒, ParentOrder.Account, ParentOrder.Symbol, type).Status == TradingOperationStatus.Allowed;
				}
			}
			return eh;
		}
	}

	protected override IEnumerable<TextComponent> ToolInfoText
	{
		get
		{
			List<TextComponent> r = new List<TextComponent>();
			r.Add(new TextComponent() { Text = ownerRenderer.낒냩남.SL, PositionIndex = 0, ShowPriority = 2 });
			if( ParentOrderPositionBase is null )
			{
				r.Add(new TextComponent() { Text = OnpaStrings.ErrNoInfo, PositionIndex = 1, ShowPriority = 0 });
				return r;
			}
			// NaN marks "offset not found yet". Each block below runs only while it is still NaN,
			// in the order: live drag, parent holder, ValidPrice.
			double offset = double.NaN;
			// The reference price falls back from the parent's dragged price, to the parent order
			// price, to the position's current price, and is then snapped to tick size.
			double pp = ParentDraggedPrice;
			if (double.IsNaN(pp))
			{
				pp = ParentOrderPrice;
			}
			if (double.IsNaN(pp))
			{
				pp = ParentPosition.CurrentPrice;
			}
			pp = ParentOrderPositionBase.Symbol.RoundPriceToTickSize(pp);
			if(double.IsNaN(offset) && !double.IsNaN(CurrentDraggedPrice) )
			{
				offset = (double )global::너.TickOffsets.CountTicks(ParentOrderPositionBase.Symbol, pp, (decimal)(CurrentDraggedPrice - pp), true);
			}
			if (double.IsNaN(offset) && ParentOrder is not null && ParentOrder.StopLoss is not null )
			{
				SlTpHolder s = ParentOrder.StopLoss;
				if(SLTPHolderIndex != 0 && SLTPHolderIndex < ParentOrder.StopLossItems.Length )
				{
					s = ParentOrder.StopLossItems[SLTPHolderIndex];
				}
				// An offset holder already stores ticks. An absolute holder's price is converted
				// into a tick count from the reference price.
				if(s.PriceMeasurement == PriceMeasurement.Offset )
				{
					offset = s.Price;
				}
				else
				{
					offset = (double)global::너.TickOffsets.CountTicks(ParentOrderPositionBase.Symbol, pp, (decimal)(pp - s.Price), true);
				}
			}
			if (double.IsNaN(offset) && ValidPrice != 0 )
			{
				offset = (double)global::너.TickOffsets.CountTicks(ParentOrderPositionBase.Symbol, pp, (decimal)(ValidPrice - pp), true);
			}
			if( double.IsNaN(offset) )
			{
				offset = 0.0;
			}
			r.Add(new TextComponent() { Text = offset.ToString(넓.냶()), PositionIndex = 1, ShowPriority = 1 });
			// The unit label follows the global offset display mode, points or ticks.
			r.Add(new TextComponent() { Text = TradingPlatform.PresentationLayer.Renderers.Helpers.Level1ValueFormatter.OffsetMode == OffsetModeView.Points ? ownerRenderer.낒냩남.Points : ownerRenderer.낒냩남.Ticks, PositionIndex = 2, ShowPriority = 0 });
			return r;
		}
	}

	protected override bool IsTrailingStop
	{
		get
		{
			if (Order is not null )
			{
				return Order.OrderType.Behavior == OrderTypeBehavior.TrailingStop;
			}
			return ParentOrder is not null && ParentOrder.StopLoss is not null && ParentOrder.StopLoss.IsTrailing;
		}
	}

	protected override bool AllowTrailingStop
	{
		get
		{
			// Fake tools never offer trailing, whatever the trading rules say.
			if( Fake )
			{
				return false;
			}
			return TradingOperations.IsOrderSLTrailAllowed(new TradingOperationParameters() { Order = ParentOrder, Position = ParentPosition }).Status == TradingOperationStatus.Allowed;
		}
	}

	public ScalperStopLossTool(IOrder order, ITradingObject tradingObject, TradingObjectsRendererBase parent, int holderIndex = 0 ) : base(order,tradingObject,parent, holderIndex)
	{

		낒냁냁 = OnpaStrings.SLApproxPrice;
		OnThemeChanged();
	}

	public override void 낒()
	{
		if (Fake)
		{
			return;
		}
		// The dragged price is captured once, so the callbacks below use the same value even if
		// CurrentDraggedPrice changes later.
		double p = CurrentDraggedPrice;
		try
		{
			PendingModify = true;
			if ( !double.IsNaN(p))
			{
				ownerRenderer.낿(p, this);
			}
			if (ParentOrder is not null )
			{
				ModifyOrderRequestParameters p0 = new ModifyOrderRequestParameters(ParentOrder) { SendingSource = ownerRenderer.SourceTitle };
				// With no existing stop-loss, the measurement comes from the order type. The
				// CalculateTicks arguments are swapped by side, so the distance is always measured
				// from entry toward the stop.
				if (ParentOrder.StopLoss is null)
				{
					// This callback only calls ownerRenderer.낒. Unlike the other branches, it
					// never clears PendingModify.
					낒냁냩 = () =>
					{
						if (!double.IsNaN(p))
						{
							ownerRenderer.낒(p, this);
						}
					};
					// If 낿(p) rejects the price, the callback runs at once and no request is
					// built.
					if (!this.낿(p))
					{
						낒냁냩();
						return;
					}
					if(p0.OrderType.SLTPPriceMeasurement == PriceMeasurement.Absolute)
					{
						p0.StopLoss = SlTpHolder.CreateSL(CurrentDraggedPrice, PriceMeasurement.Absolute);
					}
					else
					{
						double ep = ParentOrderPrice;
						double dt = ParentOrder.Side == Side.Buy ? ParentOrder.Symbol.CalculateTicks(CurrentDraggedPrice, ep) : ParentOrder.Symbol.CalculateTicks(ep, CurrentDraggedPrice);
						p0.StopLoss = SlTpHolder.CreateSL(dt, PriceMeasurement.Offset );
					}
				}
				else
				{
					// The marker snaps back to ValidPrice and PendingModify is cleared only when p
					// is NaN or ownerRenderer.낒 returns true.
					낒냁냩 = () =>
					{
						if (double.IsNaN(p) || ownerRenderer.낒(p, this))
						{
							ownerRenderer.낿(ValidPrice, this);
							PendingModify = false;
						}
					};
					if (!this.낿(p))
					{
						낒냁냩();
						return;
					}
					if (ParentOrder.StopLoss.PriceMeasurement == PriceMeasurement.Absolute)
					{
						p0.StopLoss = SlTpHolder.CreateSL(CurrentDraggedPrice, PriceMeasurement.Absolute);
					}
					else
					{
						double ep = ParentOrderPrice;
						double dt = ParentOrder.Side == Side.Buy ? ParentOrder.Symbol.CalculateTicks(CurrentDraggedPrice, ep) : ParentOrder.Symbol.CalculateTicks(ep, CurrentDraggedPrice);
						// Passing IsTrailingStop keeps an already trailing bracket trailing after
						// the move.
						p0.StopLoss = SlTpHolder.CreateSL(dt, PriceMeasurement.Offset , IsTrailingStop );
					}
				}
				// The request is stored before the confirmation is shown, so the confirmation flow
				// can read it.
				낒낻냜 = p0;
				Application.Instance.Notifications.ShowConfirmation(냭(), 낿, OnpaStrings.ConfirmSLMoving);
			}
			else if( Order is not null )
			{
				낒냁냩 = () =>
				{
					if (double.IsNaN(p) || ownerRenderer.낒(p, this))
					{
						ownerRenderer.낿(ValidPrice, this);
						PendingModify = false;
					}
				};
				if (!this.낿(p))
				{
					낒냁냩();
					return;
				}
				ModifyOrderRequestParameters p0 = new ModifyOrderRequestParameters(Order) { SendingSource = ownerRenderer.SourceTitle };
				if (IsTrailingStop)
				{
					// A trailing order is moved by changing its trail offset. That offset is
					// counted in ticks from the parent price, or from the position's current
					// price, to the dragged price, then rounded to tick size.
					double op = ParentOrder?.Price ?? ParentPosition.CurrentPrice;
					decimal offs = (decimal)global::너.TickOffsets.CountTicks( Order.Symbol, op, (decimal)( CurrentDraggedPrice - op), true);
					p0.TrailOffset = Order.Symbol.RoundPriceToTickSize((double)offs);
				}
				else
				{
					p0.TriggerPrice = p;
				}
				낒낻냜 = p0;
				Application.Instance.Notifications.ShowConfirmation(냭(), 낿, OnpaStrings.ConfirmSLMoving);
			}
			else if( ParentPosition is not null )
			{
				낒냁냩 = () =>
				{
					if (!double.IsNaN(p))
					{
						ownerRenderer.낒(p, this);
					}
				};
				if (!this.낿(p))
				{
					낒냁냩();
					return;
				}
				// A bare position gets a new order on the opposite side for its full quantity,
				// linked to it by PositionId.
				PlaceOrderRequestParameters p0 = new PlaceOrderRequestParameters()
				{
					Account = ParentPosition.Account,
					Symbol = ParentPosition.Symbol,
					PositionId = ParentPosition.Id,
					Quantity = ParentPosition.Quantity,
					Side = ParentPosition.Side == Side.Buy ? Side.Sell : Side.Buy,
					OrderTypeId = 넓.낒냣(),
					TriggerPrice = p,
					SendingSource = ownerRenderer.SourceTitle
				};
				낒낻냜 = p0;
				Application.Instance.Notifications.ShowConfirmation(냭(), 낿, 넓.낒너());
			}
		}
		catch(Exception q)
		{
			// Any failure is logged and the stored callback restores the marker.
			Core.Instance.Loggers.Log(q);
			낒냁냩?.Invoke();
		}
	}

	public override void 낿()
	{
		if (!this.AllowClose)
		{
			return;
		}
		// PendingModify is set before the dialog. A reply other than Yes clears it.
		PendingModify = true;
		if( ParentOrder is not null )
		{
			ModifyOrderRequestParameters p = new ModifyOrderRequestParameters(ParentOrder) { StopLoss = null };
			MessageBoxCallback pc = delegate (MessageBoxResult result)
			{
				if( result != MessageBoxResult.Yes )
				{
					PendingModify = false;
					return;
				}
				// The order is sent off the UI thread. PendingModify is cleared once the result
				// comes back, whether it succeeded or not.
				Task.Run(()=>{ Core.Instance.ModifyOrder(p); PendingModify = false;});
			};
			// The message comes from the order type. It is null when the request has no order
			// type, and quantity is shown in lots when the symbol type needs it.
			Application.Instance.Notifications.ShowConfirmation(p.OrderType?.GetConfirmMessage(p, new FormatSettings() { DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(p.Symbol.SymbolType) }), pc, OnpaStrings.ConfirmSLMoving);
			return;
		}
		if( Order is not null )
		{
			base.낿();
		}
	}

	public override 난.VisibleObject 낿(Point location, int value)
	{
		// Returns null so the click passes on unless mouse trading is on, trailing is allowed and
		// the click lands on the arrow. It returns this when it handles the click.
		if (!ownerRenderer.IsMouseTraidingOn)
		{
			return null;
		}
		if (!AllowTrailingStop)
		{
			return null;
		}
		if (!ArrowRect.Contains(location))
		{
			return null;
		}
		// On failure, only the pending flag is reset.
		낒냁냩 = () => PendingModify = false;
		PendingModify = true;
		Symbol s = ParentOrderPositionBase.Symbol;
		ModifyOrderRequestParameters p = null;
		if( ParentOrder is not null )
		{
			p = new ModifyOrderRequestParameters(ParentOrder);
			{
				if (!IsTrailingStop)
				{
					// Turning trailing on for a parent bracket always yields a trailing offset
					// holder. An absolute price is first converted into ticks from entry.
					if (p.StopLoss.PriceMeasurement == PriceMeasurement.Offset)
					{
						p.StopLoss = SlTpHolder.CreateSL(p.StopLoss.Price, PriceMeasurement.Offset, true);
					}
					else
					{
						double ep = ParentOrderPrice;
						double dt = ParentOrder.Side == Side.Buy ? ParentOrder.Symbol.CalculateTicks(p.StopLoss.Price, ep) : ParentOrder.Symbol.CalculateTicks(ep, p.StopLoss.Price);
						p.StopLoss = SlTpHolder.CreateSL(dt, PriceMeasurement.Offset, true);
					}
				}
				else
				{
					// Turning trailing off returns to the order type's own measurement. An
					// absolute price is rebuilt from the offset using the same sign rule as
					// ValidPrice.
					if (Core.Instance.GetOrderType(ParentOrder.OrderTypeId, ParentOrder.ConnectionId).SLTPPriceMeasurement == PriceMeasurement.Offset)
					{
						p.StopLoss = SlTpHolder.CreateSL(p.StopLoss.Price, PriceMeasurement.Offset);
					}
					else
					{
						int dir = ParentOrder.Side == Side.Buy ? -1 : 1;
						double pp = s.CalculatePrice(ParentOrderPrice, dir * p.StopLoss.Price);
						p.StopLoss = SlTpHolder.CreateSL(pp, PriceMeasurement.Absolute);
					}
				}
			}
		}
		else
		{
			p = new ModifyOrderRequestParameters(Order);
			{
				if (!IsTrailingStop)
				{
					// For a stand-alone order, the trail offset is the tick distance from the
					// trigger price to the current Bid (long) or Ask (short). The order type
					// becomes 넓.낗냑(), the id that IsTrailingOrderType matches.
					double r = ParentPosition.Side == Side.Buy ? ParentPosition.Symbol.CalculateTicks(Order.TriggerPrice, ParentPosition.Symbol.Bid) : ParentPosition.Symbol.CalculateTicks(ParentPosition.Symbol.Ask, Order.TriggerPrice);
					p.TrailOffset = r;
					p.OrderTypeId = 넓.낗냑();
				}
				else
				{
					p.TriggerPrice = Order.TriggerPrice;
					p.OrderTypeId = 넓.낒냣();
				}
			}
		}
		낒낻냜 = p;
		Application.Instance.Notifications.ShowConfirmation(냭(), 낿, OnpaStrings.ConfirmSLMoving);
		return this;
	}

	public override bool 낿(double price)
	{
		if( double.IsNaN(price) )
		{
			return false;
		}
		// The price is snapped to tick size before comparing. For example, a long position with
		// Bid 100.00 accepts 99.50 and rejects 100.00.
		price = ParentOrderPositionBase.Symbol.RoundPriceToTickSize(price);
		// The reference price stays 0 when there is no order, position or parent order. A Buy side
		// then rejects every price that is not below 0.
		double p = 0;
		if (Order is not null)
		{
			p = Order.Side != Side.Buy ? Order.Symbol.Bid : Order.Symbol.Ask;
		}
		else if (ParentPosition is not null)
		{
			p = ParentPosition.Side == Side.Buy ? ParentPosition.Symbol.Bid : ParentPosition.Symbol.Ask;
		}
		else if (ParentOrder is not null)
		{
			p = ParentOrderPrice;
		}
		return !(ParentOrderPositionBase.Side == Side.Buy ? price >= p : price <= p );
	}

	private bool IsTrailingOrderType(OrderType orderType)
	{
		// Matches an order type on the parent's connection with id 넓.낗냑() and the Manual usage
		// flag. It needs a non-null ParentOrder, which AllowDrag checks before calling it.
		return orderType.ConnectionId == ParentOrder.ConnectionId && orderType.Id == 넓.낗냑() && orderType.Usage.HasFlag(OrderTypeUsage.Manual);
	}
}
