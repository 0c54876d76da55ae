/*
 * Builds the parameter updates sent when a bracket order is changed, on top of those from the base
 * StrategyChangeRequest. BuildParamUpdates takes one of two paths. When SubOrderIndex is set, it
 * edits only that one leg through AddSubOrderParams. Otherwise it updates the main order's fields
 * and then every stop-loss and take-profit leg. AddSubOrderParams turns one PriceSettings into
 * per-leg updates keyed by the leg index.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using 낭;
using a;
using BellaVio.API.Contracts;

namespace 넌;

internal class BracketOrderModifyRequest : StrategyChangeRequest
{
	public BracketOrderModifyRequest(낭냝 order)
		: base(order)
	{
	}

	protected override IList<ParamUpdate> BuildParamUpdates(낭냝 order)
	{
		IList<ParamUpdate> list = base.BuildParamUpdates(order);
		if (order.SubOrderIndex.HasValue)
		{
			// The single leg is built from the order's own fields. Price falls back to
			// TriggerPrice when no price is set. The leg counts as trailing only when
			// OrderTypeKind equals 낭넄.날냉, and a null kind is compared as the enum's default value.
			List<PriceSettings> list2 = new List<PriceSettings>();
			list2.Add(new PriceSettings
			{
				IsTrailing = (order.OrderTypeKind.GetValueOrDefault() == 낭넄.날냉),
				Price = (order.Price ?? order.TriggerPrice),
				Quantity = order.Quantity,
				PriceOffset = order.TrailOffset
			});
			List<PriceSettings> list3 = list2;
			AddSubOrderParams(list, order.SubOrderIndex.Value, list3.First());
		}
		else
		{
			// Each main-order field is sent only when it has a value, so unset fields produce no
			// update. Every id in this branch has the same first part.
			if (order.Price.HasValue)
			{
				list.Add(new ParamUpdate
				{
					ParamId = new string[2]
					{
						v.낒낱(),
						v.낭낡()
					},
					Value = RequestNumberFormat.Format(order.Price.Value)
				});
			}
			if (order.TriggerPrice.HasValue)
			{
				list.Add(new ParamUpdate
				{
					ParamId = new string[2]
					{
						v.낒낱(),
						v.낭낲()
					},
					Value = RequestNumberFormat.Format(order.TriggerPrice.Value)
				});
			}
			if (order.Duration.HasValue)
			{
				list.Add(new ParamUpdate
				{
					ParamId = new string[2]
					{
						v.낒낱(),
						v.낭낕()
					},
					Value = EnumExtensions.GetEnumMember(order.Duration.Value)
				});
			}
			if (order.OrderType.HasValue)
			{
				list.Add(new ParamUpdate
				{
					ParamId = new string[2]
					{
						v.낒낱(),
						v.낭낢()
					},
					Value = EnumExtensions.GetEnumMember(order.OrderType.Value)
				});
			}
			if (order.Quantity.HasValue)
			{
				list.Add(new ParamUpdate
				{
					ParamId = new string[2]
					{
						v.낒낱(),
						v.낭낶()
					},
					Value = RequestNumberFormat.Format(order.Quantity.Value)
				});
			}
			// Legs are numbered from 1, with stop-losses first and then take-profits. With two
			// stop-losses and one take-profit, the take-profit gets index 3.
			int num = 1;
			foreach (PriceSettings item in Enumerable.Concat(order.StopLoss, order.TakeProfit))
			{
				AddSubOrderParams(list, num, item);
				num++;
			}
		}
		return list;
	}

	private static void AddSubOrderParams(IList<ParamUpdate> parameters, int index, PriceSettings subOrder)
	{
		// The offset is sent only for a trailing leg that has one. Price and quantity are sent
		// whenever they are present. Each goes under an id built from the leg index.
		if (subOrder.IsTrailing && subOrder.PriceOffset.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2] { $"{v.낭냍()}{index}{v.낭냝()}", v.낼() },
				Value = RequestNumberFormat.Format(subOrder.PriceOffset.Value)
			});
		}
		if (subOrder.Price.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2] { $"{v.낭냍()}{index}{v.낭냝()}", v.낭낡() },
				Value = RequestNumberFormat.Format(subOrder.Price.Value)
			});
		}
		if (subOrder.Quantity.HasValue)
		{
			parameters.Add(new ParamUpdate
			{
				ParamId = new string[2] { $"{v.낭냍()}{index}{v.낭냝()}", v.낭낶() },
				Value = RequestNumberFormat.Format(subOrder.Quantity.Value)
			});
		}
	}
}
