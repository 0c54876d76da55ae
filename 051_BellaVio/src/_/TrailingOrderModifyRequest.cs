/*
 * Appends the trail offset after the single-order updates from OrderModifyRequest, under the same
 * first id part. It is added only when TrailOffset has a value.
 */
using System.Collections.Generic;
using 낭;
using a;

namespace 넌;

internal class TrailingOrderModifyRequest : OrderModifyRequest
{
	public TrailingOrderModifyRequest(낭냝 order)
		: base(order)
	{
	}

	protected override IList<ParamUpdate> BuildParamUpdates(낭냝 order)
	{
		IList<ParamUpdate> list = base.BuildParamUpdates(order);
		if (order.TrailOffset.HasValue)
		{
			list.Add(new ParamUpdate
			{
				ParamId = new string[2]
				{
					v.낭낾(),
					v.낼()
				},
				Value = RequestNumberFormat.Format(order.TrailOffset.Value)
			});
		}
		return list;
	}
}
