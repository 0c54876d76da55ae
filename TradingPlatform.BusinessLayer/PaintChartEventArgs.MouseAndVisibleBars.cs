using System.Drawing;

namespace TradingPlatform.BusinessLayer
{
    public partial class PaintChartEventArgs
    {
        /// <summary>The chart's paint of indicators: with the mouse position over the chart.</summary>
        public PaintChartEventArgs(Graphics graphics, Rectangle rectangle, Point mouseLocation, int windowIndex)
            : this(graphics, rectangle, windowIndex)
        {
            this.MouseLocation = mouseLocation;
        }

        public Point MouseLocation { get; }

        /// <summary>Whether this is the background pass of the main window.</summary>
        public bool DrawBackground { get; set; }

        /// <summary>The first and last bar (indexes from the history's start) the window shows.</summary>
        public int LeftVisibleBarIndex { get; set; }

        public int RightVisibleBarIndex { get; set; }
    }

    public abstract partial class Indicator
    {
        /// <summary>Has the indicator paint on the chart that shows it.</summary>
        public void PaintChart(PaintChartEventArgs args) => this.OnPaintChart(args);
    }
}
