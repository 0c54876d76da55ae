using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Shared;
using TradingPlatform.PresentationLayer.Plugins.SizeManipulating.P2;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.SizeManipulating
{
	/// <summary>
	/// Size manipulation calculation that depends on the P2 data feed.
	/// It determines the position of the market maker at the manipulation price level: the number of levels with a higher priority, plus one.
	/// </summary>
	internal sealed class MarketMakerPositionCalculator : SizeManipulationCalculatorBase
	{
		#region ctor
		public MarketMakerPositionCalculator(Level2ModelBase model) : base(model) { }
		#endregion

		public override double Calculate(ManipulationItem item)
		{
			ScalperDataItemBase scalperDataItemBase = null;

			for (int i = 0; i < Model.Items.Count; ++i)
			{
				scalperDataItemBase = Model.Items[i];
				if (item.ValidPrice == scalperDataItemBase.Price)
					break;
			}

			if (scalperDataItemBase == null || scalperDataItemBase.Price != item.ValidPrice)
				return double.NaN;

			// Without market-maker detail at this price there is no position to report.
			if (scalperDataItemBase.DetailedLevels == null)
				return double.NaN;

			if (!scalperDataItemBase.DetailedLevels.Any())
				return double.NaN;

			if (!(item is P2ManipulationItem p2Item))
				return double.NaN;

			var levelId = GetLevelId(p2Item.Quote);
			if (string.IsNullOrEmpty(levelId))
				return double.NaN;

			// If several levels share the id, only the first one found is used.
			Level2Item firstLevel = scalperDataItemBase.DetailedLevels.FirstOrDefault(level => level.Id == levelId);
			if (firstLevel == null)
				return double.NaN;

			// A lower Priority number is further ahead, and ties share a position. For example,
			// with priorities 1, 2, 2, 5 and this post at 2, the result is 2.
			return scalperDataItemBase.DetailedLevels.Where(
					level => level.Priority < firstLevel.Priority).Count() + 1;
		}
	}
}
