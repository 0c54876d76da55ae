/*
 * Extends the base StrategyChangeRequest updates with the fields of a single order. Each field
 * becomes a two-part id whose first part is the same for all of them. A field is added only when
 * it has a value. So a change that sets only Quantity yields the base updates plus one quantity
 * entry.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 낭;
using a;

namespace 넌;

internal class OrderModifyRequest : StrategyChangeRequest
{
	public OrderModifyRequest(낭냝 order)
		: base(order)
	{
	}

	protected override IList<ParamUpdate> BuildParamUpdates(낭냝 order)
	{
		IList<ParamUpdate> parameters = base.BuildParamUpdates(order);
		// The one price variable is reused for Price, TriggerPrice and Quantity in turn.
		double? price = order.Price;
		if (price.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2]
				{
					v.낭낾(),
					v.낭낡()
				},
				Value = RequestNumberFormat.Format(price.Value)
			});
		}
		price = order.TriggerPrice;
		if (price.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2]
				{
					v.낭낾(),
					v.낭낲()
				},
				Value = RequestNumberFormat.Format(price.Value)
			});
		}
		// Duration and order type are sent as their enum member value. The numeric fields go
		// through RequestNumberFormat instead.
		if (order.Duration.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2]
				{
					v.낭낾(),
					v.낭낕()
				},
				Value = EnumExtensions.GetEnumMember(order.Duration.Value)
			});
		}
		if (order.OrderType.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2]
				{
					v.낭낾(),
					v.낭낢()
				},
				Value = EnumExtensions.GetEnumMember(order.OrderType.Value)
			});
		}
		price = order.Quantity;
		if (price.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2]
				{
					v.낭낾(),
					v.낭낶()
				},
				Value = RequestNumberFormat.Format(price.Value)
			});
		}
		return parameters;
	}
}
