/*
 * Passes each buffered LMAX position event to the OnNotify callback.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using Com.Lmax.Api.Position;

namespace LMAXVendor
{
	internal sealed class OpenPositionUpdateProcessor : BufferedProcessor<PositionEvent>
	{
		public Action<PositionEvent> OnNotify;

		protected override void Process(PositionEvent subject)
		{
			// OnNotify must be assigned before events arrive, because it is called without a null
			// check.
			OnNotify(subject);
		}
	}
}
