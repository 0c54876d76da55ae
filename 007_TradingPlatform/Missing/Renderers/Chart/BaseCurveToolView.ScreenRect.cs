// Chart centre: the window area a curve view last projected its points into (the Fibonacci spiral draws
// its spiral only once it has one), absent from BaseCurveToolView.cs.
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class BaseCurveToolView
    {
        /// <summary>The client area of the window of the last screen-point update; (-1, -1) before the first.</summary>
        protected Rectangle currentScreenRect = new Rectangle(-1, -1, 0, 0);
    }
}
