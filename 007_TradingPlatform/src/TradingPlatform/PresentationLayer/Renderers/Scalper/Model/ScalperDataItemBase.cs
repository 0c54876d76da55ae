/*
 * Extends the book row with an additional type, which starts as None. It also holds an array of
 * detailed Level2Item entries, which stays null until a caller assigns it.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    public class ScalperDataItemBase : Level2DataItemBase
    {
        public ScalperDataItemAdditionalType AdditionalType;
        private Level2Item[] detailedLevels;

        public Level2Item[] DetailedLevels
        {
            get { return detailedLevels; }
            set { detailedLevels = value; }
        }

        public ScalperDataItemBase()
        {
            AdditionalType = ScalperDataItemAdditionalType.None;
        }
    }
}
