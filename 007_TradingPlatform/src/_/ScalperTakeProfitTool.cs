/*
 * Represents a take-profit marker on the scalper ladder. The marker is tied to one of three
 * things: a take-profit order of its own, a take-profit holder of a parent order, or a position.
 * ValidPrice and OrderQty work out the price and quantity to show from whichever of these is set,
 * and ToolInfoText turns the distance from the parent price into a tick or point count. 낒 turns a
 * finished drag into a modify or place request, stored in 낒낻냜, and asks for confirmation. Before
 * that it sets 낒냁냩 to the handler that runs when the move is rejected or throws. Each drag path
 * first checks the price with 낿(double).
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;

namespace 냤;

internal class ScalperTakeProfitTool : ScalperSlTpToolBase
{
	/// <summary>
	/// The order's own price wins. Otherwise the parent's holder at SLTPHolderIndex is used, and
	/// index 0 or an out-of-range index falls back to TakeProfit. The result is 0 when no source
	/// exists, and ToolInfoText treats 0 as having no price.
	/// </summary>
	public override double ValidPrice
	{
		get
		{
			if (Order != null)
			{
				return Order.Price;
			}
			if (ParentOrder != null)
			{
				SlTpHolder slTpHolder = ParentOrder.TakeProfit;
				if (SLTPHolderIndex != 0 && SLTPHolderIndex < ParentOrder.TakeProfitItems.Length)
				{
					slTpHolder = ParentOrder.TakeProfitItems[SLTPHolderIndex];
				}
				if (slTpHolder != null)
				{
					if (slTpHolder.PriceMeasurement == PriceMeasurement.Absolute)
					{
						return slTpHolder.Price;
					}
					// An offset holder is stored unsigned, so the sign follows the parent side. A
					// Buy parent with offset 10 passes 10 to CalculatePrice, and a Sell parent
					// passes -10.
					return ParentOrder.Symbol.CalculatePrice(ParentOrderPrice, ((ParentOrder.Side == Side.Buy) ? 1 : (-1)) * slTpHolder.Price);
				}
			}
			return 0.0;
		}
	}

	/// <summary>
	/// Order takes precedence over ParentOrder. A per-item quantity is shown only when there are
	/// several take-profit items and the index is in range. With a single item it shows
	/// RemainingQuantity, and with no order at all it shows 0.
	/// </summary>
	public override double OrderQty
	{
		get
		{
			IOrder iOrder = Order ?? ParentOrder;
			if (iOrder != null && iOrder.TakeProfitItems.Length > 1 && SLTPHolderIndex < iOrder.TakeProfitItems.Length)
			{
				return iOrder.TakeProfitItems[SLTPHolderIndex].Quantity;
			}
			if (iOrder == null)
			{
				return 0.0;
			}
			return iOrder.RemainingQuantity;
		}
	}

	/// <summary>
	/// Builds up to three label parts: the TP caption, a signed distance, and its unit. Without a
	/// parent order or position, only "-" follows the caption.
	/// </summary>
	protected override IEnumerable<TextComponent> ToolInfoText
	{
		get
		{
			List<TextComponent> list = new List<TextComponent>
			{
				new TextComponent
				{
					Text = ownerRenderer.낒냩남.TP,
					PositionIndex = 0u,
					ShowPriority = 2u
				}
			};
			if (ParentOrderPositionBase == null)
			{
				list.Add(new TextComponent
				{
					Text = "-",
					PositionIndex = 1u,
					ShowPriority = 0u
				});
				return list;
			}
			double num = double.NaN;
			// The reference price is the parent's dragged price, then the parent order price, then
			// the position's current price. It is rounded to tick size before counting.
			double num2 = ParentDraggedPrice;
			if (double.IsNaN(num2))
			{
				num2 = ParentOrderPrice;
			}
			if (double.IsNaN(num2))
			{
				num2 = ParentPosition.CurrentPrice;
			}
			num2 = ParentOrderPositionBase.Symbol.RoundPriceToTickSize(num2);
			// The distance comes from the first source that yields a value: this tool's drag in
			// progress, then the parent's holder, then ValidPrice. If none does, 0 is shown.
			if (double.IsNaN(num) && !double.IsNaN(CurrentDraggedPrice))
			{
				num = (double)global::너.TickOffsets.CountTicks(ParentOrderPositionBase.Symbol, num2, (decimal)(CurrentDraggedPrice - num2), true, double.NaN);
			}
			if (double.IsNaN(num) && ParentOrder != null && ParentOrder.TakeProfit != null)
			{
				SlTpHolder slTpHolder = ParentOrder.TakeProfit;
				if (SLTPHolderIndex != 0 && SLTPHolderIndex < ParentOrder.TakeProfitItems.Length)
				{
					slTpHolder = ParentOrder.TakeProfitItems[SLTPHolderIndex];
				}
				// Offset holders already hold a tick distance and are shown as is. Absolute
				// holders are converted by counting ticks from the reference price.
				num = ((slTpHolder.PriceMeasurement != PriceMeasurement.Offset) ? ((double)global::너.TickOffsets.CountTicks(ParentOrderPositionBase.Symbol, num2, (decimal)(slTpHolder.Price - num2), true, double.NaN)) : slTpHolder.Price);
			}
			if (double.IsNaN(num) && ValidPrice != 0.0)
			{
				num = (double)global::너.TickOffsets.CountTicks(ParentOrderPositionBase.Symbol, num2, (decimal)(ValidPrice - num2), true, double.NaN);
			}
			if (double.IsNaN(num))
			{
				num = 0.0;
			}
			list.Add(new TextComponent
			{
				Text = num.ToString(g.qf.냶()),
				PositionIndex = 1u,
				ShowPriority = 1u
			});
			// The unit reads Points only when the formatter's OffsetMode is Points, and Ticks
			// otherwise.
			list.Add(new TextComponent
			{
				Text = ((TradingPlatform.PresentationLayer.Renderers.Helpers.Level1ValueFormatter.OffsetMode != OffsetModeView.Points) ? ownerRenderer.낒냩남.Ticks : ownerRenderer.낒냩남.Points),
				PositionIndex = 2u,
				ShowPriority = 0u
			});
			return list;
		}
	}

	/// <summary>
	/// Take-profit markers never trail; both trailing flags are fixed to false.
	/// </summary>
	protected override bool AllowTrailingStop => false;

	protected override bool IsTrailingStop => false;

	public ScalperTakeProfitTool(IOrder parentOrder, ITradingObject parentObject, TradingObjectsRendererBase orderToolModel, int takeProfitIndex = 0)
		: base(parentOrder, parentObject, orderToolModel, takeProfitIndex)
	{
		낒냁냁 = g.qf.낭낳();
		OnThemeChanged();
	}

	/// <summary>
	/// priceValue is read once, so each rollback delegate captures the same number. A parent order
	/// gets its take-profit modified, an order of its own gets its price modified, and a bare
	/// position gets a new closing order. In every branch a price that fails 낿(double) runs the
	/// rollback delegate at once instead of showing a confirmation.
	/// </summary>
	public override void 낒()
	{
		double priceValue = CurrentDraggedPrice;
		if (Fake)
		{
			return;
		}
		try
		{
			PendingModify = true;
			if (!double.IsNaN(priceValue))
			{
				ownerRenderer.낿(priceValue, this);
			}
			if (ParentOrder != null)
			{
				ModifyOrderRequestParameters modifyParameters = new ModifyOrderRequestParameters(ParentOrder)
				{
					SendingSource = ownerRenderer.SourceTitle
				};
				// A new take-profit uses the order type's SLTPPriceMeasurement. The else branch
				// below keeps the measurement of the existing holder instead.
				if (ParentOrder.TakeProfit == null)
				{
					낒냁냩 = delegate
					{
						if (!double.IsNaN(priceValue))
						{
							ownerRenderer.낒(priceValue, this);
						}
					};
					if (!낿(priceValue))
					{
						낒냁냩();
						return;
					}
					if (modifyParameters.OrderType.SLTPPriceMeasurement == PriceMeasurement.Absolute)
					{
						modifyParameters.TakeProfit = SlTpHolder.CreateTP(CurrentDraggedPrice, PriceMeasurement.Absolute, double.NaN, double.NaN);
					}
					else
					{
						_ = ParentOrderPrice;
						// The CalculateTicks arguments are swapped for sells, so the tick count is
						// measured toward the profit side for both buy and sell parents.
						double price = ((ParentOrder.Side != Side.Buy) ? ParentOrder.Symbol.CalculateTicks(CurrentDraggedPrice, ParentOrderPrice) : ParentOrder.Symbol.CalculateTicks(ParentOrderPrice, CurrentDraggedPrice));
						modifyParameters.TakeProfit = SlTpHolder.CreateTP(price, PriceMeasurement.Offset, double.NaN, double.NaN);
					}
				}
				else
				{
					// This rollback also snaps the marker back to ValidPrice and clears
					// PendingModify, but only when priceValue is NaN or ownerRenderer.낒 returns
					// true.
					낒냁냩 = delegate
					{
						if (double.IsNaN(priceValue) || ownerRenderer.낒(priceValue, this))
						{
							ownerRenderer.낿(ValidPrice, this);
							PendingModify = false;
						}
					};
					if (!낿(priceValue))
					{
						낒냁냩();
						return;
					}
					if (ParentOrder.TakeProfit.PriceMeasurement == PriceMeasurement.Absolute)
					{
						modifyParameters.TakeProfit = SlTpHolder.CreateTP(CurrentDraggedPrice, PriceMeasurement.Absolute, double.NaN, double.NaN);
					}
					else
					{
						_ = ParentOrderPrice;
						double price2 = ((ParentOrder.Side != Side.Buy) ? ParentOrder.Symbol.CalculateTicks(CurrentDraggedPrice, ParentOrderPrice) : ParentOrder.Symbol.CalculateTicks(ParentOrderPrice, CurrentDraggedPrice));
						modifyParameters.TakeProfit = SlTpHolder.CreateTP(price2, PriceMeasurement.Offset, double.NaN, double.NaN);
					}
				}
				낒낻냜 = modifyParameters;
				Application.Instance.Notifications.ShowConfirmation(냭(), 낿, g.qf.낤냎());
				return;
			}
			if (Order != null)
			{
				낒냁냩 = delegate
				{
					if (double.IsNaN(priceValue) || ownerRenderer.낒(priceValue, this))
					{
						ownerRenderer.낿(ValidPrice, this);
						PendingModify = false;
					}
				};
				if (!낿(priceValue))
				{
					낒냁냩();
					return;
				}
				ModifyOrderRequestParameters modifyOrderRequestParameters = new ModifyOrderRequestParameters(Order)
				{
					Price = priceValue,
					SendingSource = ownerRenderer.SourceTitle
				};
				낒낻냜 = modifyOrderRequestParameters;
				Application.Instance.Notifications.ShowConfirmation(냭(), 낿, g.qf.낤냎());
			}
			else
			{
				if (ParentPosition == null)
				{
					return;
				}
				낒냁냩 = delegate
				{
					if (!double.IsNaN(priceValue))
					{
						ownerRenderer.낒(priceValue, this);
					}
				};
				if (!낿(priceValue))
				{
					낒냁냩();
				}
				else
				{
					// A bare position is closed by a new order on the opposite side for the full
					// position quantity. The order is linked through PositionId and priced at the
					// dragged price.
					PlaceOrderRequestParameters placeOrderRequestParameters = new PlaceOrderRequestParameters
					{
						Account = ParentPosition.Account,
						Symbol = ParentPosition.Symbol,
						PositionId = ParentPosition.Id,
						Quantity = ParentPosition.Quantity,
						Side = ((ParentPosition.Side == Side.Buy) ? Side.Sell : Side.Buy),
						OrderTypeId = g.qf.낒난(),
						Price = priceValue,
						SendingSource = ownerRenderer.SourceTitle
					};
					낒낻냜 = placeOrderRequestParameters;
					Application.Instance.Notifications.ShowConfirmation(냭(), 낿, g.qf.낒너());
				}
			}
		}
		catch (Exception exception)
		{
			// Any exception is logged, and the rollback delegate set so far, if any, is run.
			Core.Instance.Loggers.Log(exception);
			낒냁냩?.Invoke();
		}
	}

	/// <summary>
	/// Does nothing unless AllowClose is set. A parent order has its take-profit cleared by a
	/// modify with TakeProfit null after confirmation. An order of its own is handled by the base.
	/// </summary>
	public override void 낿()
	{
		if (!AllowClose)
		{
			return;
		}
		// Set before confirmation so the tool stays locked while the removal is pending; it is
		// released when the removal is declined or the modify request reports failure.
		PendingModify = true;
		if (ParentOrder != null)
		{
			ModifyOrderRequestParameters modifyParameters = new ModifyOrderRequestParameters(ParentOrder)
			{
				TakeProfit = null
			};
			Application.Instance.Notifications.ShowConfirmation(modifyParameters.OrderType?.GetConfirmMessage(modifyParameters, new FormatSettings
			{
				DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(modifyParameters.Symbol.SymbolType)
			}), delegate(MessageBoxResult r)
			{
				if (r == MessageBoxResult.Yes)
				{
					// The modify runs on a worker thread. Only a Failure status unlocks the tool
					// here, so a successful removal leaves PendingModify set.
					Task.Run(delegate
					{
						if (Core.Instance.ModifyOrder(modifyParameters).Status == TradingOperationResultStatus.Failure)
						{
							PendingModify = false;
						}
					});
				}
				else
				{
					PendingModify = false;
				}
			}, g.qf.낤냎());
		}
		else if (Order != null)
		{
			base.낿();
		}
	}

	/// <summary>
	/// Accepts only prices strictly on the profit side of a reference: above it for buy-side
	/// parents, below it for sell-side ones. The reference is Ask or Bid for an order by its side,
	/// Bid for a long position and Ask for a short one, otherwise the parent order price. For
	/// example, a long position with Bid 100.25 accepts 100.50 but rejects 100.25. NaN is always
	/// rejected.
	/// </summary>
	public override bool 낿(double price)
	{
		if (double.IsNaN(price))
		{
			return false;
		}
		double currentprice;
		if (Order != null)
		{
			currentprice = ((Order.Side == Side.Buy) ? Order.Symbol.Ask : Order.Symbol.Bid);
		}
		else if (ParentPosition != null)
		{
			currentprice = ((ParentPosition.Side == Side.Buy) ? ParentPosition.Symbol.Bid : ParentPosition.Symbol.Ask);
		}
		else
		{
			currentprice = ParentOrderPrice;
		}
		return !((ParentOrderPositionBase.Side == Side.Buy) ? (price <= currentprice) : (price >= currentprice));
	}
}
