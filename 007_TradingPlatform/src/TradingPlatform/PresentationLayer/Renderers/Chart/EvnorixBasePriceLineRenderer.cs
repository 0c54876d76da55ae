/*
 * Draws a horizontal dashed line across a chart window at a fixed price. It also reports that
 * price as both the minimum and maximum of its data, so the price becomes part of the vertical
 * range. The pen is rebuilt each time the style is assigned. Nothing is drawn for a negative price
 * or for a line that falls outside the window.
 */
using System.Drawing;
using System.Xml.Serialization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Scripts.Dynamic;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Renders a horizontal line at the base price.
    /// </summary>
    public class EvnorixBasePriceLineRenderer : ChartBaseRenderer
    {
        double basePrice;
        ColorStyleWidth colorStyleWidth;
        Pen pen;

        public double BasePrice
        {
            get { return basePrice; }
            set { basePrice = value; }
        }

        public ColorStyleWidth ColorStyleWidth
        {
            get { return colorStyleWidth; }
            // Disposes the previous pen first, so each assignment leaves one live pen built from
            // the new color, width and line style.
            set
            {
                colorStyleWidth = value;
                if (pen != null)
                    pen.Dispose();

                pen = new Pen(colorStyleWidth.Color, colorStyleWidth.Width);
                Utils.ProcessPen(pen, colorStyleWidth.Style);
            }
        }

        public EvnorixBasePriceLineRenderer()
        {                        
            ColorStyleWidth = new ColorStyleWidth(Color.FromArgb(83, 92, 101), LineStyle.Dash, 1);
        }

        public override bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            // This renderer contributes exactly one value, BasePrice, to the range.
            min = max = BasePrice;
            return true;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!Visible || basePrice < 0)
                return;            

            Rectangle windowRect = window.ClientRectangle;
            // The base price is converted on the Y axis, so the marker is horizontal.
            int zeroLine = (int)window.PointsConverter.GetScreenY(basePrice);

            // The bounds are inclusive, so a line lying exactly on the top or bottom edge is still
            // drawn.
            if (windowRect.Y <= zeroLine && zeroLine <= windowRect.Bottom)
                gr.DrawLine(pen, windowRect.Left, zeroLine, windowRect.Right, zeroLine);
        }
    }
}
