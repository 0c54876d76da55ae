/*
 * Adds bracket-order fields to the flat key/value parameters from the base
 * OrderEntryUpdateRequest. A field is written only when it has a value, and it overwrites any key
 * the base already set.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 낭;
using a;

namespace 넌;

internal class BracketOrderPlaceRequest : OrderEntryUpdateRequest
{
	public BracketOrderPlaceRequest(낭냝 order)
		: base(order)
	{
	}

	protected override IDictionary<string, string> BuildParameters(낭냝 order)
	{
		IDictionary<string, string> dictionary = base.BuildParameters(order);
		if (order.OrderTypeKind.HasValue)
		{
			// The kind is wrapped between two fixed strings. Type, side and duration use their
			// description after a fixed prefix.
			dictionary[v.낒냅()] = v.낭냭() + EnumExtensions.GetEnumMember(order.OrderTypeKind) + v.낭너();
		}
		if (order.OrderType.HasValue)
		{
			dictionary[v.낭냗()] = v.낭낔() + EnumExtensions.GetDescription(order.OrderType.Value);
		}
		if (order.Side.HasValue)
		{
			dictionary[v.낭냿()] = v.낭냠() + EnumExtensions.GetDescription(order.Side.Value);
		}
		if (order.Price.HasValue)
		{
			dictionary[v.낭낫()] = RequestNumberFormat.Format(order.Price.Value);
		}
		if (order.TriggerPrice.HasValue)
		{
			dictionary[v.낭넊()] = RequestNumberFormat.Format(order.TriggerPrice.Value);
		}
		if (order.Quantity.HasValue)
		{
			dictionary[v.낭냃()] = RequestNumberFormat.Format(order.Quantity.Value);
		}
		if (order.Duration.HasValue)
		{
			dictionary[v.낭냒()] = v.낭냩() + EnumExtensions.GetDescription(order.Duration.Value);
		}
		// Only the first stop-loss and the first take-profit are used, and only their PriceOffset.
		// Later legs and the legs' prices are not sent, and an empty list skips the entry.
		if (order.StopLoss.Count > 0 && order.StopLoss[0].PriceOffset.HasValue)
		{
			dictionary[v.낭넇()] = RequestNumberFormat.Format(order.StopLoss[0].PriceOffset.Value);
		}
		if (order.TakeProfit.Count > 0 && order.TakeProfit[0].PriceOffset.HasValue)
		{
			dictionary[v.낭냾()] = RequestNumberFormat.Format(order.TakeProfit[0].PriceOffset.Value);
		}
		return dictionary;
	}
}
