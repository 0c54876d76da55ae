// Chart centre: data of two drawing tools whose views are in the repository and whose data classes are
// not (the Gann box, the price marker); written from the views' calls.
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>A Gann box: a rectangle over two points divided by horizontal (price) and vertical (time) levels.</summary>
    public class GannBoxDataCacheTool : BaseGannDataCacheTool
    {
        private static readonly double[] defaultLevels = { 0, 0.25, 0.382, 0.5, 0.618, 0.75, 1 };

        /// <summary>Whether the box is filled with <see cref="FillBrush"/>.</summary>
        public bool fill;

        public override DrawingType Type => DrawingType.GannBox;

        public List<FibonacciLevelOptions> HorizontalLevels { get; } = new List<FibonacciLevelOptions>();

        public List<FibonacciLevelOptions> VerticalLevels { get; } = new List<FibonacciLevelOptions>();

        public Brush FillBrush => new SolidBrush(Color.FromArgb(40, this.Color));

        public GannBoxDataCacheTool()
        {
            foreach (var level in defaultLevels)
            {
                this.HorizontalLevels.Add(new FibonacciLevelOptions(level));
                this.VerticalLevels.Add(new FibonacciLevelOptions(level));
            }
        }

        /// <summary>The level's own pen when it has custom options (the caller disposes it), else the tool's pen.</summary>
        public Pen GetLevelPen(FibonacciLevelOptions level, bool highlight)
        {
            if (level.UseCustom && level.Line != null)
                return new Pen(level.Line.Color, level.Line.Width);
            return highlight ? this.PenHighlight : this.Pen;
        }

        public override int MinPointsCount => 2;

        public override int MaxPointsCount => 2;
    }

    /// <summary>A price marker: one point whose price is shown in a plate, kept in the symbol's tick and digits.</summary>
    public class PriceMarkerDataCacheTool : DataCacheTool
    {
        /// <summary>The marked price (read back from <see cref="FormatedPrice"/> by the view).</summary>
        public double Price;

        public string FormatedPrice { get; set; } = string.Empty;

        public double TickSize { get; set; }

        public int VisibleDigits { get; set; }

        public override DrawingType Type => DrawingType.PriceMarker;

        public Brush FillBrush => new SolidBrush(this.Color);

        public Brush PricePointBrush => new SolidBrush(this.Color);

        public override int MinPointsCount => 1;

        public override int MaxPointsCount => 1;
    }
}
