/*
 * Adds the fields of a single new order to the base OrderEntryUpdateRequest parameters. Each field
 * is written only when it has a value, and it overwrites a key the base already set.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 낭;
using a;

namespace 넌;

internal class OrderPlaceRequest : OrderEntryUpdateRequest
{
	public OrderPlaceRequest(낭냝 order)
		: base(order)
	{
	}

	protected override IDictionary<string, string> BuildParameters(낭냝 order)
	{
		IDictionary<string, string> dictionary = base.BuildParameters(order);
		// The kind entry is written only when the base returned at least one parameter. With an
		// empty base dictionary it is left out, even if OrderTypeKind is set.
		if (dictionary.Count > 0 && order.OrderTypeKind.HasValue)
		{
			dictionary[v.낒냅()] = v.낭냭() + EnumExtensions.GetEnumMember(order.OrderTypeKind) + v.낭너();
		}
		if (order.OrderType.HasValue)
		{
			dictionary[v.낭낖()] = v.낭낔() + EnumExtensions.GetDescription(order.OrderType.Value);
		}
		if (order.Side.HasValue)
		{
			dictionary[v.낭넃()] = v.낭냠() + EnumExtensions.GetDescription(order.Side.Value);
		}
		if (order.Price.HasValue)
		{
			dictionary[v.낭냔()] = RequestNumberFormat.Format(order.Price.Value);
		}
		if (order.TriggerPrice.HasValue)
		{
			dictionary[v.낭냦()] = RequestNumberFormat.Format(order.TriggerPrice.Value);
		}
		if (order.Quantity.HasValue)
		{
			dictionary[v.낭냳()] = RequestNumberFormat.Format(order.Quantity.Value);
		}
		if (order.Duration.HasValue)
		{
			dictionary[v.낭넋()] = v.낭냩() + EnumExtensions.GetDescription(order.Duration.Value);
		}
		return dictionary;
	}
}
