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
	/// It searches for the level of the market maker at the manipulation price level and sums the size of all levels with the same or a higher priority.
	/// </summary>
	internal sealed class SizeAheadCalculator : SizeManipulationCalculatorBase
	{
		#region ctor
		public SizeAheadCalculator(Level2ModelBase model) : base(model) { }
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

			if (scalperDataItemBase.DetailedLevels == null)
				return double.NaN;

			if (!scalperDataItemBase.DetailedLevels.Any())
				return double.NaN;

			if (!(item is P2ManipulationItem p2Item))
				return double.NaN;

			var levelId = GetLevelId(p2Item.Quote);
			if (string.IsNullOrEmpty(levelId))
				return double.NaN;

			Level2Item firstLevel = scalperDataItemBase.DetailedLevels.FirstOrDefault(level => level.Id == levelId);
			if (firstLevel == null)
				return double.NaN;

			// The <= keeps this post's own size and any ties. For example, with priority and size
			// pairs (1, 100), (2, 300), (2, 50), (4, 20) and this post at 2, the result is 450.
			return scalperDataItemBase.DetailedLevels.Where(
				level => level.Priority <= firstLevel.Priority).Sum(level => level.Size);
		}
	}
}
