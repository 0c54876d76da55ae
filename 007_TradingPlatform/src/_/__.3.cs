/*
 * A stop tool variant that never closes, never trails and rejects every price. Its Id is its own
 * order Id plus a fixed suffix. 낒 flags a pending modification, and the constructor applies the
 * theme at once, so brushes exist before the first paint.
 */
using TradingPlatform.BusinessLayer;

namespace 냤
{
	internal class 냤냺 : ScalperSlTpToolBase
	{
		public const string 낒낔냟 = "STL";

		public override double ValidPrice => 0.0;

		public override bool AllowClose => false;

		protected override bool AllowTrailingStop => false;

		protected override bool IsTrailingStop => false;

		public override string Id => ((ITradingObject)base.Order).Id + g.qf.날냈();

		public 냤냺(IOrder order, ITradingObject parent, TradingObjectsRendererBase owner)
			: base(order, parent, owner)
		{
			OnThemeChanged();
		}

		public override void 낿()
		{
			_ = AllowClose;
		}

		public override void 낒()
		{
			PendingModify = true;
		}

		public override bool 낿(double price)
		{
			return false;
		}

		private void ResetPendingModify()
		{
			PendingModify = false;
		}
	}
}
