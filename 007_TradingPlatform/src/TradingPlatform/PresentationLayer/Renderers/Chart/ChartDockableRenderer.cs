/*
 * Holds a dock style, a size and a rectangle for a chart renderer, with no docking by default. The
 * three virtual properties only store values, which derived renderers may override.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Dockable renderer.
    /// </summary>
    public class ChartDockableRenderer : ChartBaseRenderer, IChartDockableRenderer
    {
        private System.Drawing.Rectangle rectangle;
        private System.Drawing.Size size;
        private DockStyle docking;

        /// <summary>
        /// The renderer starts undocked, and its size and rectangle begin empty.
        /// </summary>
        public ChartDockableRenderer()
        {
            Docking = DockStyle.None;
        }

        public virtual DockStyle Docking
        {
            get { return docking; }
            set { docking = value; }
        }

        public virtual System.Drawing.Size Size
        {
            get { return size; }
            set { size = value; }
        }

        public virtual System.Drawing.Rectangle Rectangle
        {
            get { return rectangle; }
            set { rectangle = value; }
        }
    }
}
