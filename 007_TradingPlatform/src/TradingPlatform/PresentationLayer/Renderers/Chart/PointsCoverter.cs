/*
 * Converts between screen pixels and chart data for chart windows. The bar-based converters treat
 * the series' column 0 as ascending x data, find fractional bar positions by linear search, and
 * map them to pixels through the window's first bar i1 and XScale; one variant anchors i1 at the
 * left edge, the other at the right. The XY converter maps both axes linearly from minimum values,
 * and the empty converters pass values through unchanged or report no conversion.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class PointsCoverter : IPointsConverter
    {
        protected ChartWindow ww;
        protected ISeries series;

        /// <summary>
        /// Linear scan that returns a fractional bar index, interpolating between neighbours: with
        /// x data 10, 20, 30 a value of 25 gives 1.5. Values outside the data, or any series that
        /// is not ascending, give -1.
        /// </summary>
        protected double FindIndex(double value)
        {
            int count = series.Count;
            double x1 = 0;

            for (int i = 0; i < count - 1; i++)
            {
                // Reuses the previous iteration's next value so each step reads the series once.
                double value1 = i > 0 ? x1 : series.GetValue(i, 0);
                if (value == value1)
                    return i;
                x1 = series.GetValue(i + 1, 0);
                double value2 = x1;
                if (value == value2)
                    return i + 1;
                if (value1 < value && value < value2)
                    return i + (value - value1) / (value2 - value1);
            }

            // A single-element series never enters the loop, so its only value is matched here.
            if (series.Count == 1 && value == series.GetValue(0, 0))
                return 0;

            return -1;
        }

        public PointsCoverter(ChartWindow ww, ISeries series)
        {
            this.ww = ww;
            this.series = series;
        }

        public virtual double GetDataX(double x)
        {
            System.Drawing.Rectangle r = ww.ClientRectangle;

            // Screen x becomes a fractional bar position from the left edge; rounding to 7
            // decimals lets positions that land on a bar compare equal to its integer index.
            double fl = System.Math.Round((x - r.X) / ww.XScale + ww.i1, 7);
            int i = (int)fl;
            // Positions outside the series return 0 rather than a data value.
            if (i < 0 || i >= series.Count)
                return 0;

            // The last bar has no next value to interpolate toward, so its own value is returned.
            if (fl == i || i == series.Count - 1) // for exact value (i + 0.0)
                return series.GetValue(i, 0);

            double res1 = series.GetValue(i, 0);
            double res2 = series.GetValue(i + 1, 0);

            return res1 + (res2 - res1) * (fl - i);
        }

        public virtual double GetDataY(double y)
        {
            if (ww.YScale == 0)
                return 0;
            // Inverse of GetScreenY; a zero YScale would divide by zero, so 0 is returned instead.
            return (ww.ClientRectangle.Bottom - y) / ww.YScale + ww.FminFloatY;
        }

        public virtual double GetScreenX(double timeX, PointConverterSettings settings = null)
        {
            System.Drawing.Rectangle r = ww.ClientRectangle;

            double ind = FindIndex(timeX);
            // Times not found in the series map to pixel 0.
            if (ind == -1)
                return 0;

            return r.X + (ind - ww.i1) * ww.XScale;
        }

        public virtual double GetScreenY(double priceY)
        {
            return ww.ClientRectangle.Bottom - (priceY - ww.FminFloatY) * ww.YScale;
        }

        /// <summary>
        /// Same as GetScreenY but uses a caller-supplied bottom instead of reading ClientRectangle
        /// on every call.
        /// </summary>
        public double GetScreenYFast(double priceY, int bottom)
        {
            return bottom - (priceY - ww.FminFloatY) * ww.YScale;
        }

        public virtual double GetBarIndex(double timeX)
        {
            return FindIndex(timeX);
        }

        public virtual double GetScreenX(int barIndex)
        {
            System.Drawing.Rectangle r = ww.ClientRectangle;

            if (barIndex == -1)
                return 0;

            return r.X + (barIndex - ww.i1) * ww.XScale;
        }

        public virtual double GetBarIndexByScreenX(double screenX)
        {
            System.Drawing.Rectangle r = ww.ClientRectangle;
            // Counts bars back from the right edge; with i1 50, XScale 10, right edge 500 and
            // screenX 480 the position is 48. When i1 is below im the position is shifted forward
            // by im minus i1.
            double fl = System.Math.Round(ww.i1 - (r.Right - screenX) / ww.XScale, 7);
            if (ww.i1 < ww.im)
                fl = ww.im - ww.i1 + fl;
            int i = (int)fl;
            if (i < 0 || i >= series.Count)
                return -1;

            return fl;
        }
    }

    /// <summary>
    /// Variant where i1 is the bar drawn at the right edge of the client area rather than the left.
    /// </summary>
    public class PointsCoverterI1IsRight : PointsCoverter
    {
        public PointsCoverterI1IsRight(ChartWindow ww, ISeries series)
                : base(ww, series)
        {

        }

        public override double GetDataX(double x)
        {
            System.Drawing.Rectangle r = ww.ClientRectangle;

            double fl = System.Math.Round(ww.i1 - (r.Right - x) / ww.XScale, 7);
            if (ww.i1 < ww.im)
                fl = ww.im - ww.i1 + fl;
            int i = (int)fl;
            if (i < 0 || i >= series.Count)
                return 0;

            if (fl == i || i == series.Count - 1) // for exact value (i + 0.0)
                return series.GetValue(i, 0);

            double res1 = series.GetValue(i, 0);
            double res2 = series.GetValue(i + 1, 0);

            return res1 + (res2 - res1) * (fl - i);
        }

        public override double GetScreenX(double dataX, PointConverterSettings settings = null)
        {
            System.Drawing.Rectangle r = ww.ClientRectangle;
            double ind = FindIndex(dataX);
            if (ind == -1)
                return 0;

            // When im exceeds i1, screen positions move left by that many bars; a negative shift
            // is clamped to zero.
            double shift = (ww.im - ww.i1) * ww.XScale;
            if (shift < 0)
                shift = 0;

            return r.Right - (ww.i1 - ind) * ww.XScale - shift;
        }

        public override double GetScreenX(int barIndex)
        {
            System.Drawing.Rectangle r = ww.ClientRectangle;

            if (barIndex == -1)
                return 0;

            double shift = (ww.im - ww.i1) * ww.XScale;
            if (shift < 0)
                shift = 0;

            return r.Right - (ww.i1 - barIndex) * ww.XScale - shift;
        }

        public override double GetBarIndex(double timeX)
        {
            return FindIndex(timeX);
        }
    }

    /// <summary>
    /// Pass-through converter: values are already pixels, and bar indexes are not supported for
    /// screen lookups, so that call throws.
    /// </summary>
    public class PointsCoverterEmpty : IPointsConverter
    {
        public double GetDataX(double x)
        {
            return x;
        }

        public double GetDataY(double y)
        {
            return y;
        }

        public double GetScreenX(double timeX, PointConverterSettings settings = null)
        {
            return timeX;
        }

        public double GetScreenY(double priceY)
        {
            return priceY;
        }

        public double GetScreenYFast(double priceY, int bottom)
        {
            return priceY;
        }

        public double GetBarIndex(double timeX)
        {
            return 0;
        }

        public double GetScreenX(int barIndex)
        {
            return barIndex;
        }

        public double GetBarIndexByScreenX(double screenX)
        {
            throw new Exception("Time Scale uses custom PointConvertor");
        }
    }

    public class PointConverterSettings
    {
        public bool showRightBorder;

        public PointConverterSettings()
        { }

        public PointConverterSettings(bool showRightBorder)
        {
            this.showRightBorder = showRightBorder;
        }
    }

    /// <summary>
    /// Linear XY mapping on both axes from FminFloatX and FminFloatY, with no bars; bar-based calls
    /// return fixed values or throw.
    /// </summary>
    public class PointsCoverterXY : IPointsConverter
    {
        protected EvnorixChartDiagramWindow ww;

        public PointsCoverterXY(EvnorixChartDiagramWindow window)
        {
            ww = window;
        }

        public double GetDataX(double x)
        {
            if (ww.XScale == 0)
                return 0;
            // When Shifted is on, half a unit of XScale is added before dividing, moving the
            // mapping by half a step.
            return ww.FminFloatX + (x - ww.ClientRectangle.X + (Shifted ? ww.XScale / 2 : 0)) / ww.XScale;
        }

        public double GetDataY(double y)
        {
            if (ww.YScale == 0)
                return 0;
            return (ww.ClientRectangle.Bottom - y) / ww.YScale + ww.FminFloatY;
        }

        public double GetScreenX(double timeX, PointConverterSettings settings = null)
        {
            return ww.ClientRectangle.X + (timeX - ww.FminFloatX) * ww.XScale;
        }

        public double GetScreenY(double priceY)
        {
            return ww.ClientRectangle.Bottom - (priceY - ww.FminFloatY) * ww.YScale;
        }

        public double GetScreenYFast(double priceY, int bottom)
        {
            return bottom - (priceY - ww.FminFloatY) * ww.YScale;
        }

        private bool shifted;
        public bool Shifted { get { return shifted; } set { shifted = value; } }

        public double GetBarIndex(double i)
        {
            return -1;
        }

        public double GetScreenX(int barIndex)
        {
            throw new Exception("Screen X for bar indexes not supported in Correlation chart");
        }

        public double GetBarIndexByScreenX(double screenX)
        {
            return 0;
        }
    }

    public class ScreenPointsConverterEmpty : IScreenPointsConverter
    {
        /// <summary>
        /// Always reports no conversion and leaves the coordinates unchanged.
        /// </summary>
        public bool Convert(ChartWindow window, ref double screenX, ref double screenY)
        {
            return false;
        }
    }
}
