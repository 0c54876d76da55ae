/*
 * Single-point text drawing of type Label that adds a corner number and X/Y distances. These are
 * stored as plain integer fields with no range checks, and nothing in this class reads them.
 */
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class LabelDataCacheTool : TextDataCacheTool
    {
        public override DrawingType Type => DrawingType.Label;

        private int cornerNum;
        private int xDistance;
        private int yDistance;

        public int CornerNum
        {
            get => cornerNum;
            set => cornerNum = value;
        }

        public int XDistance
        {
            get => xDistance;
            set => xDistance = value;
        }

        public int YDistance
        {
            get => yDistance;
            set => yDistance = value;
        }

        public LabelDataCacheTool()
        {
            // One anchor point, unlike the two-point line tools.
            InitPoints(1);
        }
    }
}
