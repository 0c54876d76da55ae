/*
 * Edits the stop loss and take profit of an open position. Populate records the starting holders,
 * and OnSubmit validates a market request built from the current holders. After confirmation,
 * Modify compares each holder with its starting value and then cancels, modifies or places the
 * matching protective order. Position is cleared and the window is closed after both calls.
 */
using System.Collections.Generic;
using System.Linq;
using OrderEntryPanel.Resources;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.ViewModels.ModifyScreens;

public class ModifyPositionViewModel : PositionViewModel
{
	private SlTpHolder _stopLoss;
	private SlTpHolder _takeProfit;
	/// <summary>
	/// Snapshots taken in Populate, which Modify compares against to decide whether anything
	/// changed.
	/// </summary>
	private SlTpHolder initialStopLoss;
	private SlTpHolder initialTakeProfit;

	[Bindable("stopLoss")] private SlTpHolder StopLoss
	{
		get => _stopLoss;
		set => SetValue(ref _stopLoss, value);
	}

	[Bindable("takeProfit")] private SlTpHolder TakeProfit
	{
		get => _takeProfit;
		set => SetValue(ref _takeProfit, value);
	}

	public override void Populate(OrderEntryModel model)
	{
		base.Populate(model);

		StopLoss = initialStopLoss = model.OrderParameters.StopLoss;
		TakeProfit = initialTakeProfit = model.OrderParameters.TakeProfit;
	}

	private void Modify(Order order, SlTpHolder initialHolder, SlTpHolder newHolder)
	{
		// Uses SlTpHolder's default equality, so an unchanged holder sends nothing.
		if (EqualityComparer<SlTpHolder>.Default.Equals(initialHolder, newHolder))
			return;

		// Clearing a holder cancels its existing order; with no order there is nothing to do.
		if (newHolder == null)
		{
			if (order != null)
				Core.Instance.CancelOrder(new CancelOrderRequestParameters {Order = order, SendingSource = "Modify Position screen"});
			return;
		}

		var side = Position.Side;
		OrderTypeBehavior behavior;
		// Trailing takes precedence over the type; otherwise SL maps to Stop and TP maps to Limit.
		if (newHolder.IsTrailing)
			behavior = OrderTypeBehavior.TrailingStop;
		else
			behavior = newHolder.Type == CloseOrderType.SL ? OrderTypeBehavior.Stop : OrderTypeBehavior.Limit;

		// Takes the first order type on the position's connection that has this behavior and the
		// SLTP usage flag.
		var type = Core.Instance.Connections[Position.ConnectionId]?.BusinessObjects?.OrderTypes?.FirstOrDefault(o => o.Behavior == behavior &&
																				o.Usage.HasFlag(OrderTypeUsage.SLTP));

		if (type == null)
		{
			Application.Instance.Notifications.ShowError("Order type is not set");
			return;
		}

		if (order != null && type != null)
		{
			var parameters = new ModifyOrderRequestParameters(order)
			{
				OrderTypeId = type.Id,
				SendingSource = "Modify Position screen"
			};
			if (newHolder.IsTrailing)
				parameters.TrailOffset = newHolder.Price;
			else
			{
				// Offsets are signed by type and side before being applied to the open price: SL
				// on Buy and TP on Sell use -1, and the others use +1, so an SL offset of 10 on a
				// Buy position becomes -10. Absolute prices pass through unchanged.
				double expectedPrice = newHolder.PriceMeasurement == PriceMeasurement.Absolute ? newHolder.Price : Symbol.CalculatePrice(Position.OpenPrice, newHolder.Price * (newHolder.Type == CloseOrderType.SL ? (side == Side.Buy ? -1 : 1) : (side == Side.Buy ? 1 : -1)));
				if (behavior == OrderTypeBehavior.Stop)
					parameters.TriggerPrice = expectedPrice;
				else
					parameters.Price = expectedPrice;
			}

			Core.Instance.ModifyOrder(parameters);
		}
		else
		{
			// With no existing order, a new one is placed on the opposite side for the whole
			// position quantity and linked by PositionId; a trailing price is used as the trail
			// offset without conversion.
			double stopPrice = newHolder.Price;
			if (!newHolder.IsTrailing && newHolder.PriceMeasurement == PriceMeasurement.Offset)
				stopPrice = Symbol.CalculatePrice(Position.OpenPrice, newHolder.Price * (newHolder.Type == CloseOrderType.SL ? (side == Side.Buy ? -1 : 1) : (side == Side.Buy ? 1 : -1)));
			var orderParameters = new PlaceOrderRequestParameters
			{
				Symbol = Symbol,
				Account = Account,
				Side = Position.Side == Side.Buy ? Side.Sell : Side.Buy,
				Quantity = Position.Quantity,
				OrderTypeId = type.Id,
				PositionId = Position.Id,
				SendingSource = "Modify Position screen"
			};
			if (behavior == OrderTypeBehavior.TrailingStop)
				orderParameters.TrailOffset = stopPrice;
			else if (behavior == OrderTypeBehavior.Stop)
				orderParameters.TriggerPrice = stopPrice;
			else
				orderParameters.Price = stopPrice;
			Core.Instance.PlaceOrder(orderParameters);
		}
	}

	private protected override void OnSubmit(object obj)
	{
		if (Position == null)
			return;

		// This market request is built only for validation and the confirmation text; Modify sends
		// the actual changes.
		var requestParameters = new PlaceOrderRequestParameters
		{
			Symbol = Symbol,
			Account = Account,
			Side = Position.Side,
			OrderTypeId = Symbol.GetAlowedOrderTypes(OrderTypeUsage.CRT)?.FirstOrDefault(ot => ot.Behavior == OrderTypeBehavior.Market)?.Id,
			Quantity = Position.Quantity,
			StopLoss = StopLoss,
			TakeProfit = TakeProfit
		};
		if (requestParameters.OrderType != null)
			requestParameters.TimeInForce = requestParameters.OrderType.AllowedTifs.FirstOrDefault();
		if (!IsModelValid(requestParameters))
			return;

		ShowConfirmation(GetConfirmationMessageText(requestParameters), result =>
		{
			if (result != MessageBoxResult.Yes)
				return;
			
			// Stop loss is handled before take profit, each against its own existing order.
			Modify(Position.StopLoss, initialStopLoss, StopLoss);
			Modify(Position.TakeProfit, initialTakeProfit, TakeProfit);
			Position = null;
			Window.Close();
		}, "ConfirmOrderPositionModification");
	}

	private string GetConfirmationMessageText(OrderRequestParameters requestParameters)
	{
		return "Modify position #" +
		       $"{Position?.Id ?? "N/A"} " +
		       $"{Symbol} " +
		       OrderType.GetSLTPComfirmMessage(requestParameters) + " " +
		       $"for {Account}?";
	}

	private bool IsModelValid(OrderRequestParameters requestParameters)
	{
		if (requestParameters.OrderType == null)
		{
			Application.Instance.Notifications.ShowError("Order type is not set");
			return false;
		}

		var result = requestParameters.OrderType.ValidateOrderRequestParameters(requestParameters);
		// Any state other than Yes shows the reason and stops the submit.
		if (result.State != ValidateState.Yes)
		{
			Application.Instance.Notifications.ShowError(result.Reason);
			return false;
		}

		return true;
	}
}
