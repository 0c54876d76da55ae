/*
 * Extends the OrderPlaceRequest parameters for a trailing order. The kind entry is set whenever
 * OrderTypeKind has a value, whatever the size of the base dictionary. The trail offset is added
 * when it is present.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using 낭;
using a;

namespace 넌;

internal class TrailingOrderPlaceRequest : OrderPlaceRequest
{
	public TrailingOrderPlaceRequest(낭냝 order)
		: base(order)
	{
	}

	protected override IDictionary<string, string> BuildParameters(낭냝 order)
	{
		IDictionary<string, string> dictionary = base.BuildParameters(order);
		if (order.OrderTypeKind.HasValue)
		{
			dictionary[v.낒냅()] = v.낭냭() + EnumExtensions.GetEnumMember(order.OrderTypeKind.Value) + v.낭너();
		}
		if (order.TrailOffset.HasValue)
		{
			dictionary[v.낭냊()] = v.낭냻() + RequestNumberFormat.Format(order.TrailOffset.Value);
		}
		return dictionary;
	}
}
