using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.Shared;
using TradingPlatform.PresentationLayer.Plugins.SizeManipulating.P2;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.SizeManipulating
{
	/// <summary>
	/// Size manipulation calculation that depends on the P2 data feed.
	/// It determines the size manipulation by counting the levels quoted before the last update of the P2 post for the manipulation price level.
	/// </summary>
	internal sealed class QuotedBeforeCountCalculator : SizeManipulationCalculatorBase
	{
		#region ctor
		public QuotedBeforeCountCalculator(Level2ModelBase model) : base(model) { }
		#endregion

		public override double Calculate(ManipulationItem item)
		{
			ScalperDataItemBase scalperDataItemBase = null;

			for (int i = 0; i < Model.Items.Count; ++i)
			{
				scalperDataItemBase = Model.Items[i];
				// If no price matches, the loop ends on the last item, so the price is checked
				// again below.
				if (item.ValidPrice == scalperDataItemBase.Price)
					break;
			}

			if (scalperDataItemBase == null || scalperDataItemBase.Price != item.ValidPrice)
				return double.NaN;

			if (scalperDataItemBase.DetailedLevels == null)
				return double.NaN;

			if (!scalperDataItemBase.DetailedLevels.Any())
				return double.NaN;

			if (!(item is P2ManipulationItem p2Item))
				return double.NaN;

			// The strict < leaves out levels quoted at the same moment as the update. For example,
			// with quote times of 1 s, 3 s and 5 s and an update at 3 s, the result is 1.
			return scalperDataItemBase.DetailedLevels.Where(
			level => level.QuoteTime < p2Item.Quote.LastUpdateTime).Count();
		}
	}
}
