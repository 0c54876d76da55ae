using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.Shared;
using TradingPlatform.PresentationLayer.Plugins.SizeManipulating.P2;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.SizeManipulating
{
	/// <summary>
	/// Size manipulation calculation that depends on the P2 data feed.
	/// It determines the size manipulation by adding the size of levels quoted before the last update of the P2 post for the manipulation price level.
	/// </summary>
	internal sealed class QuotedBeforeSizeCalculator : SizeManipulationCalculatorBase
	{
		#region ctor
		public QuotedBeforeSizeCalculator(Level2ModelBase model) : base(model) { }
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

			// This uses the same time filter as the count, but adds sizes. For example, sizes 200,
			// 50 and 70 at 1 s, 3 s and 5 s, with an update at 3 s, give 200.
			return scalperDataItemBase.DetailedLevels.Where(
				level => level.QuoteTime < p2Item.Quote.LastUpdateTime).Sum(level => level.Size);
		}
	}
}
