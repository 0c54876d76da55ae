/*
 * A symbol note whose symbol box is centred horizontally on the anchor and sits fully above it, so
 * the box's bottom edge touches the anchor.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;

    public class DownArrowToolView : SymbolNoteToolView
    {

        public override string Title
        {
            get
            {
                return g.qf.냋냅();
            }
        }

        public DownArrowToolView(DataCacheTool dcTool) : base(dcTool)
        {
        }

        internal override PointF GetSymbolLocation()
        {
            // Example: anchor (100,200) with a 20x30 symbol gives location (90,170).
            return new PointF
            {
                X = base.screenPoints[0][0] - (float)base.SymbolSize.Width / 2.0f,
                Y = base.screenPoints[0][1] - (float)base.SymbolSize.Height
            };
        }
    }
}
