/*
 * Trading button built on TradingTextRectangle whose inner textRectangle is a ButtonController
 * created by the Inintialize override; EdgeFilter reads and writes that inner object directly.
 */
using TradingPlatform.PresentationLayer.Renderers;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Tools.View.TradingTools.Controls
{
    public class TradingButtonController : TradingTextRectangle
    {
        public RectangleEdgeFilter EdgeFilter
        {
            get => textRectangle.EdgeFilter;
            set => textRectangle.EdgeFilter = value;
        }

        #region Constructors

        public TradingButtonController(bool isBuy)
            : base(isBuy)
        { }


        protected override void Inintialize()
        {
            textRectangle = new ButtonController();
        }
        #endregion
    }
}
