using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
	/// <summary>
	/// The dom surface chart windows container.
	/// </summary>
	public class DomSurfaceChartWindowsContainer : ChartWindowsContainer
	{
		#region Properties
		
        /// <summary>
        /// Gets or sets the marketdepth renderer for DomSurfaceChart
        /// </summary>
        public DomSurfaceMarketDepthDataRenderer MarketDepthDataRenderer { get; set; }

		#endregion
		
		#region Constructors

        /// <summary>
        /// Inits object instance
        /// </summary>
        public DomSurfaceChartWindowsContainer(Chart chart, ChartTimeScaleRenderer newTimeScaleRenderer) : base(chart, newTimeScaleRenderer)
        {
        }

		#endregion

		#region Methods

        /// <summary>
        /// Positions ChartWindow instances inside the container's Rectangle
        /// </summary>
        public override void LayoutWindows()
        {
            // The depth panel takes up to 80% of the width on the right side; for example 1000 px
            // wide with a preferred 900 px gives 800 px.
            if ((MarketDepthDataRenderer is { Visible: true }))
            {
                var width = MarketDepthDataRenderer.PreferredWidth;
                if (width > Rectangle.Width * 0.8)
                {
                    width = (int)(Rectangle.Width * 0.8);
                }
                // The width is shrunk only while the base layout runs, so chart windows fit the
                // left part, then restored so the panel can sit flush with the right edge.
                this.Rectangle.Width -= width;
                base.LayoutWindows();
                this.Rectangle.Width += width;
                this.MarketDepthDataRenderer.Rectangle = new Rectangle(this.Rectangle.Width - width, this.Rectangle.Top, width, this.Rectangle.Height);
            }
            else
            {
                base.LayoutWindows();
            }
        }

		#endregion		
	}
}
