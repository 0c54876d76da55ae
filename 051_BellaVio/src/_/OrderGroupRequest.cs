/*
 * Builds one request that places several orders together as a group. The constructor flattens the
 * dictionary from BuildParams into an array of alternating keys and values in ParamUpdates. For
 * example, two orders with three keys each, plus the two group keys, give a 16-element array.
 * BuildParams writes the group kind and the order count, then per-order keys that carry the
 * order's position.
 */
using System.Collections.Generic;
using System.Linq;
using a;
using TradingPlatform.BusinessLayer;
using 낭;

namespace 넌;

internal class OrderGroupRequest : OrderEntryUpdateRequest
{
	public OrderGroupRequest(List<낭냝> orders)
	{
		ParamUpdates = Enumerable.ToArray(Enumerable.SelectMany(BuildParams(orders), (KeyValuePair<string, string> pair) => new string[2] { pair.Key, pair.Value }));
	}

	protected static IDictionary<string, string> BuildParams(List<낭냝> orders)
	{
		Dictionary<string, string> dictionary = new Dictionary<string, string>
		{
			[v.낒냅()] = v.낭냭() + EnumExtensions.GetEnumMember(낭넄.날냍) + v.낭너()
		};
		dictionary[v.낭냜()] = $"{v.낭냻()}{orders.Count}";
		Dictionary<string, string> dictionary2 = dictionary;
		// Orders are numbered from 1 in list order. An empty list still yields the kind entry and
		// a count of 0.
		int num = 1;
		foreach (낭냝 item in orders)
		{
			// An order with a TrailOffset is marked with kind 날냉 and also gets its offset entry.
			// Every other order is marked with 날냦.
			dictionary2[$"{v.낭냁()}{num}"] = v.낭냭() + (item.TrailOffset.HasValue ? EnumExtensions.GetEnumMember(낭넄.날냉) : EnumExtensions.GetEnumMember(낭넄.날냦)) + v.낭너();
			if (item.TrailOffset.HasValue)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낭냱()}"] = v.낭냻() + RequestNumberFormat.Format(item.TrailOffset.Value);
			}
			if (item.Side.HasValue)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒낖()}"] = v.낭냠() + item.Side.Value.GetDescription();
			}
			if (item.OrderType.HasValue)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒넃()}"] = v.낭낔() + item.OrderType.Value.GetDescription();
			}
			if (item.Price.HasValue)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒냔()}"] = RequestNumberFormat.Format(item.Price.Value);
			}
			if (item.TriggerPrice.HasValue)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒넇()}"] = RequestNumberFormat.Format(item.TriggerPrice.Value);
			}
			if (item.Duration.HasValue)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒냾()}"] = v.낭냩() + item.Duration.Value.GetDescription();
			}
			if (item.Quantity.HasValue)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒냦()}"] = RequestNumberFormat.Format(item.Quantity.Value);
			}
			// Symbol and account are written only when non-null, and they are wrapped in the same
			// two strings as the kind value.
			if (item.SymbolId != null)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒냳()}"] = v.낭냭() + item.SymbolId + v.낭너();
			}
			if (item.Account != null)
			{
				dictionary2[$"{v.낭냁()}{num}{v.낒냒()}"] = v.낭냭() + item.Account + v.낭너();
			}
			num++;
		}
		return dictionary2;
	}
}
