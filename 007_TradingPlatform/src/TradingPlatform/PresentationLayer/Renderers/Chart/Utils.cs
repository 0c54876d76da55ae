/*
 * Shared drawing and number helpers for the chart renderers. The static Utils class holds
 * process-wide flags, mouse-wheel defaults and four prebuilt StringFormat objects, which its
 * static constructor creates once. It also has stateless helpers for comparison, gradient cloud
 * fills, grayscale colours, volume text, truncation and rounding, contrast colours and pen dash
 * styles. MultiModeBrush and MultiModePen pair a normal GDI+ object with a faded grayscale twin
 * built by Utils.ToGrayscale and keep the two in step. FormatStringGenerator builds numeric format
 * strings in one shared StringBuilder, and Numeric rounds to a step.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;
using TradingPlatform.BusinessLayer;
using LineStyle = TradingPlatform.BusinessLayer.LineStyle;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Utils
    {
        #region Static booleans

        public static bool IsAlgoStudioEmbedded = false;
        public static bool IsAlgoStudio = false;

        public static ProductType DefaultProductType;

        public static bool IsAbbreviateVolumes = false;

        /// <summary>
        /// Evaluated on every read, so it follows the core's current trading status: trading counts
        /// as locked whenever that status is anything other than Normal.
        /// </summary>
        public static bool LockTrading => BusinessLayer.Core.Instance.TradingStatus != BusinessLayer.TradingStatus.Normal;

        public static long TicksInSecond;

        #endregion

        #region Global chart mouse settings

        /// <summary>
        /// Default wheel action for each modifier combination: the plain wheel zooms, Ctrl zooms
        /// the price, Shift scrolls and Shift+Ctrl scrolls the price; the groups below hold each
        /// combination's scroll mode and step sizes.
        /// </summary>
        public static ChartMouseWheelAction ChartMouseWheelAction = ChartMouseWheelAction.Zoom;
        public static ChartMouseWheelAction ChartMouseWheelActionCTRL = ChartMouseWheelAction.PriceZoom;
        public static ChartMouseWheelAction ChartMouseWheelActionShift = ChartMouseWheelAction.Scroll;
        public static ChartMouseWheelAction ChartMouseWheelActionShiftCtrl = ChartMouseWheelAction.PriceScroll;

        public static ChartMouseScrollActionType ChartMouseWheelActionScrollType = ChartMouseScrollActionType.Percent;
        public static int ChartMouseWheelActionScrollPercent = 10;
        public static int ChartMouseWheelActionScrollBarsCount = 5;
        public static int ChartMouseWheelActionPriceScrollPercent = 1;

        public static ChartMouseScrollActionType ChartMouseWheelActionCTRLScrollType = ChartMouseScrollActionType.Percent;
        public static int ChartMouseWheelActionCTRLScrollPercent = 10;
        public static int ChartMouseWheelActionCTRLScrollBarCount = 5;
        public static int ChartMouseWheelActionCTRLPriceScrollPercent = 1;

        public static ChartMouseScrollActionType ChartMouseWheelActionShiftScrollType = ChartMouseScrollActionType.Percent;
        public static int ChartMouseWheelActionShiftScrollPercent = 10;
        public static int ChartMouseWheelActionShiftScrollBarsCount = 5;
        public static int ChartMouseWheelActionShiftPriceScrollPercent = 1;

        public static ChartMouseScrollActionType ChartMouseWheelActionShiftCtrlScrollType = ChartMouseScrollActionType.Percent;
        public static int ChartMouseWheelActionShiftCtrlScrollPercent = 10;
        public static int ChartMouseWheelActionShiftCtrlScrollBarsCount = 5;
        public static int ChartMouseWheelActionShiftCtrlPriceScrollPercent = 1;

        #endregion

        public static bool ResetLayouts = true;

        #region Build-in StringFormat

        /// <summary>
        /// Shared instances handed out by GetStringFormatFromDataGridViewContentAlignment; changing
        /// a property on one changes it for every caller.
        /// </summary>
        public static StringFormat StringFormatCenterCenter;
        public static StringFormat StringFormatNearCenter;
        public static StringFormat StringFormatFarCenter;
        public static StringFormat StringFormatEmpty;

        #endregion

        #region Constructor / Destructor

        /// <summary>
        /// Runs once before Utils is first used, so the shared formats exist before any renderer
        /// asks for them; StringFormatEmpty keeps the default StringFormat settings.
        /// </summary>
        static Utils()
        {
            StringFormatCenterCenter = new StringFormat();
            StringFormatCenterCenter.Alignment = StringAlignment.Center;
            StringFormatCenterCenter.LineAlignment = StringAlignment.Center;
            StringFormatNearCenter = new StringFormat();
            StringFormatNearCenter.Alignment = StringAlignment.Near;
            StringFormatNearCenter.LineAlignment = StringAlignment.Center;
            StringFormatFarCenter = new StringFormat();
            StringFormatFarCenter.Alignment = StringAlignment.Far;
            StringFormatFarCenter.LineAlignment = StringAlignment.Center;
            StringFormatEmpty = new StringFormat();
        }

        #endregion

        /// <summary>
        /// Uses exact double equality, so values that differ only by rounding error are not Equal;
        /// an operator outside the six listed returns false.
        /// </summary>
        public static bool CompareByOperator(double value1, double value2, ComparingSymbols operatorType, int lotSize = -1)
        {
            switch (operatorType)
            {
                case ComparingSymbols.Equal: return value1 == value2;
                case ComparingSymbols.NotEqual: return value1 != value2;
                case ComparingSymbols.Less: return value1 < value2;
                case ComparingSymbols.LessOrEqual: return value1 <= value2;
                case ComparingSymbols.More: return value1 > value2;
                case ComparingSymbols.MoreOrEqual: return value1 >= value2;
                default: return false;
            }
        }

        private const int DIVERGENCE = 70;
        private const int MAXDIVERGE = 192;
        private const int MINDIVERGE = 127;
        private const int STDDIVERGE = 127;
        private const double BODYDIVERGE = 0.33;

        /// <summary>
        /// Fills the region between two lines with colours at alpha 128. Line A runs from (x1, y1)
        /// to (x0, y0) and line B from (x1, y3) to (x0, y2). Columns are walked from x0 down to
        /// just past x1, so x0 is expected to be the larger x. Colour order is picked per column:
        /// color1 starts at the upper edge when A is above B, otherwise color2 does. gradienMethod
        /// 1 draws a solid column in that first colour; any other value shades from the first
        /// colour to the second in bands sampleRate pixels tall.
        /// </summary>
        public static void paintCloud(Graphics gr, double x0, double x1, double y0, double y1, double y2, double y3, Color color1, Color color2, int gradienMethod)
        {
            Color color_for_graphics1, color_for_graphics2;
            int sampleRate = 4;
            // When both lines are flat in whole pixels the area is one rectangle and is painted as
            // such, unless x0 is exactly one pixel past x1, which goes to the per-column branch.
            if ((int)y0 == (int)y1 && (int)y2 == (int)y3 && (int)x0 != (int)(x1 + 1))
            {
                int i;
                Pen pen;
                if (gradienMethod == 1)
                {
                    for (i = (int)x0; i > x1; i--)
                    {
                        int i1 = (int)y1;
                        int i3 = (int)y3;
                        if (i1 < i3)
                        {
                            color_for_graphics1 = color1;
                            color_for_graphics2 = color2;
                        }
                        else
                        {
                            color_for_graphics1 = color2;
                            color_for_graphics2 = color1;
                        }
                        pen = new Pen(Color.FromArgb(128, color_for_graphics1));
                        gr.DrawLine(pen, i, i1, i, i3);
                    }
                }
                else
                {
                    int i1 = (int)y1;
                    int i3 = (int)y3;
                    if (i1 < i3)
                    {
                        color_for_graphics1 = color1;
                        color_for_graphics2 = color2;
                    }
                    else
                    {
                        color_for_graphics1 = color2;
                        color_for_graphics2 = color1;
                    }
                    pen = new Pen(Color.FromArgb(128, color_for_graphics1));
                    int r1 = color_for_graphics1.R;
                    int g1 = color_for_graphics1.G;
                    int b1 = color_for_graphics1.B;
                    byte r2 = color_for_graphics2.R;
                    int g2 = color_for_graphics2.G;
                    int b2 = color_for_graphics2.B;
                    int r, g, b;
                    int delta = Math.Abs(i1 - i3);
                    double deltaR = ((double)(r2 - r1)) / delta;
                    double deltaG = ((double)(g2 - g1)) / delta;
                    double deltaB = ((double)(b2 - b1)) / delta;
                    int y = 0;
                    int beginY = Math.Min(i1, i3);
                    int i_min = (int)x0;
                    int i_max = ((int)x1) + 1;

                    // Rows beginY+1 through beginY+delta are painted in bands that start every
                    // sampleRate rows, each as full-width horizontal lines in one colour, where
                    // the colour at offset i0 is the first colour plus i0 times the per-pixel
                    // step. Example: delta 20 with red going from 0 to 200 gives deltaR 10, so
                    // bands start at offsets 1, 5, 9, 13 and 17 with red 10, 50, 90, 130 and 170.
                    for (int i0 = 1; i0 < delta; i0 += sampleRate)
                    {
                        y = i0 + beginY;
                        r = r1 + (int)(i0 * deltaR);
                        g = g1 + (int)(i0 * deltaG);
                        b = b1 + (int)(i0 * deltaB);
                        pen = new Pen(Color.FromArgb(128, r, g, b));
                        int maxy = y + sampleRate - 1;
                        if (sampleRate == 1) maxy = y + 1;
                        if (maxy > beginY + delta) maxy = delta + beginY;
                        for (int j = y; j <= maxy; j++)
                        {
                            gr.DrawLine(pen, i_min, j, i_max, j);
                        }
                    }
                }
            }
            else
            {
                for (int i = (int)x0; i > x1; i--)
                {
                    // Linear interpolation along each line: at i = x1 this gives y1 and y3, and at
                    // i = x0 it gives y0 and y2.
                    int i1 = (int)(y1 + (i - x1) * (y0 - y1) / (x0 - x1));
                    int i3 = (int)(y3 + (i - x1) * (y2 - y3) / (x0 - x1));
                    if (i1 < i3)
                    {
                        color_for_graphics1 = color1;
                        color_for_graphics2 = color2;
                    }
                    else
                    {
                        color_for_graphics1 = color2;
                        color_for_graphics2 = color1;
                    }

                    Pen pen = new Pen(Color.FromArgb(128, color_for_graphics1));
                    if (gradienMethod == 1)
                        gr.DrawLine(pen, i, i1, i, i3);
                    else
                    {
                        // Where the lines meet the gradient has no height, so one short line in
                        // the first colour is drawn instead.
                        if (i1 == i3)
                        {
                            gr.DrawLine(pen, i, i1, i + 1, i3);
                            continue;
                        }

                        int r1 = color_for_graphics1.R;
                        int g1 = color_for_graphics1.G;
                        int b1 = color_for_graphics1.B;

                        byte r2 = color_for_graphics2.R;
                        int g2 = color_for_graphics2.G;
                        int b2 = color_for_graphics2.B;

                        int r;
                        int g;
                        int b;


                        int delta = Math.Abs(i1 - i3);
                        double deltaR = ((double)(r2 - r1)) / delta;
                        double deltaG = ((double)(g2 - g1)) / delta;
                        double deltaB = ((double)(b2 - b1)) / delta;
                        int y = 0;
                        int beginY = Math.Min(i1, i3);

                        // The same banded gradient as in the flat case, drawn as vertical segments
                        // within this single column.
                        for (int i0 = 1; i0 < delta; i0 += sampleRate)
                        {
                            y = i0 + beginY;
                            r = r1 + (int)(i0 * deltaR);
                            g = g1 + (int)(i0 * deltaG);
                            b = b1 + (int)(i0 * deltaB);
                            pen = new Pen(Color.FromArgb(128, r, g, b));
                            int maxy = y + sampleRate - 1;
                            if (sampleRate == 1) maxy = y + 1;
                            if (maxy > beginY + delta) maxy = delta + beginY;
                            gr.DrawLine(pen, i, y, i, maxy);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Averages the three channels with integer division and divides alpha by fadeFactor, so an
        /// opaque colour (A 255) with fadeFactor 2 gets alpha 127. A fadeFactor of at least 1 keeps
        /// alpha within the 0 to 255 range that Color.FromArgb accepts.
        /// </summary>
        public static Color ToGrayscale(Color input, double fadeFactor)
        {
            var alpha = input.A;
            var average = (int)((input.R + input.G + input.B) / 3);

            var c = Color.FromArgb(alpha, average, average, average);

            return Color.FromArgb((int)((c.A) / fadeFactor), c);
        }

        /// <summary>
        /// Returns a new bitmap of the same size, owned by the caller, drawn through a colour
        /// matrix that sets each of R, G and B to 0.3 R + 0.59 G + 0.11 B of the source pixel and
        /// leaves alpha unchanged.
        /// </summary>
        public static Bitmap MakeGrayscale3(Bitmap original)
        {
            // Create a blank bitmap the same size as original.
            Bitmap newBitmap = new Bitmap(original.Width, original.Height);

            // Get a graphics object from the new image.
            Graphics g = Graphics.FromImage(newBitmap);

            // Create the gray color matrix.
            System.Drawing.Imaging.ColorMatrix colorMatrix = new System.Drawing.Imaging.ColorMatrix(
                new float[][]
                {
                    new float[] {0.3f, 0.3f, 0.3f, 0, 0},
                    new float[] {0.59f, 0.59f, 0.59f,0, 0},
                    new float[] {0.11f, 0.11f, 0.11f, 0, 0},
                    new float[] {    0,     0,     0, 1, 0},
                    new float[] {    0,     0,     0, 0, 1}
                });

            // Make an attributes object that uses the color matrix.
            ImageAttributes attributes = new ImageAttributes();
            attributes.SetColorMatrix(colorMatrix);

            // Draw the original image on the new image using the gray color matrix.
            g.DrawImage(original,
                new Rectangle(0, 0, original.Width, original.Height),
                0, 0, original.Width, original.Height,
                    GraphicsUnit.Pixel, attributes);

            g.Dispose();
            return newBitmap;
        }

        public static void ProcessDateInterval(ref long fromTick, ref long toTick, CashItem data, object AllowedPeriods, bool HistoryDataMode, bool customPeriodMode)
        {
        }

        /// <summary>
        /// Abbreviation applies when either the global flag or the argument is true. The largest
        /// threshold that the absolute value reaches picks the unit, so negative volumes are
        /// abbreviated too. Example: 1,234,567 becomes 1.234567, is truncated to 1.2 and is joined
        /// to the M string through the DoubleDot string. Without abbreviation, stVolume is returned
        /// when it is non-empty, otherwise volume.ToString().
        /// </summary>
        public static string GetVolumeFormat(double volume, string stVolume, bool? IsAbbreviateVolumes = null)
        {
            if(Utils.IsAbbreviateVolumes || (IsAbbreviateVolumes != null && IsAbbreviateVolumes.Value)) 
            {
                var unit = Plugins.Resources.Strings.EmptyChar;
                if (Math.Abs(volume) >= 1e12)
                {
                    volume = volume / 1e12;
                    unit = Plugins.Resources.Strings.T;
                }
                else if (Math.Abs(volume) >= 1e9)
                {
                    volume = volume / 1e9;
                    unit = Plugins.Resources.Strings.G;
                }
                else if (Math.Abs(volume) >= 1e6)
                {
                    volume = volume / 1e6;
                    unit = Plugins.Resources.Strings.M;
                }
                else if (Math.Abs(volume) >= 1000)
                {
                    volume = volume / 1000;
                    unit = Plugins.Resources.Strings.k;
                }

                if (!string.IsNullOrEmpty(unit))
                {
                    return TruncateDouble(volume, 1) + Plugins.Resources.Strings.DoubleDot + unit;
                }
            }

            if (!string.IsNullOrEmpty(stVolume))
            {
                return stVolume;
            }

            return volume.ToString();
        }

        /// <summary>
        /// Truncates toward zero after signCount decimal places: 1.26 with 1 place becomes 12.6,
        /// then 12, then 1.2, and -1.26 becomes -1.2.
        /// </summary>
        public static double TruncateDouble(double value, int signCount)
        {
            double factor = Math.Pow(10, signCount);
            return Math.Truncate(value * factor) / factor;
        }

        /// <summary>
        /// The same truncation in decimal arithmetic; the factor is computed with Math.Pow and then
        /// cast to decimal.
        /// </summary>
        public static decimal TruncateDouble(decimal value, int signCount)
        {
            decimal factor = (decimal)Math.Pow(10, signCount);
            return Math.Truncate(value * factor) / factor;
        }

        /// <summary>
        /// Counts whole steps toward zero using decimal arithmetic, which avoids binary rounding in
        /// the division: 7.3 with step 0.5 gives 14.6, then 14, then 7.0. A step of zero or less
        /// returns the value unchanged, and NaN or values outside the decimal range throw
        /// OverflowException on conversion.
        /// </summary>
        public static double TruncateToIncrement(double value, double roundToValue)
        {
            if (roundToValue <= 0)
                return value;

            return (double)((decimal)(long)((decimal)value / (decimal)roundToValue) * (decimal)roundToValue);
        }

        /// <summary>
        /// Like TruncateToIncrement but rounds to the nearest step, with halves going away from
        /// zero: 7.25 with step 0.5 gives 14.5, then 15, then 7.5. NaN is returned early because it
        /// cannot be converted to decimal.
        /// </summary>
        public static double RoundToIncrement(double value, double roundToValue)
        {
            if (roundToValue <= 0 || double.IsNaN(value))
                return value;

            return (double)((decimal)(long)Math.Round((decimal)value / (decimal)roundToValue, MidpointRounding.AwayFromZero) * (decimal)roundToValue);
        }

        /// <summary>
        /// Luminance uses the 0.299, 0.587 and 0.114 weights and is inverted, so bright colours
        /// give lum below 0.5. With twoColors, bright colours get black and dark colours get white
        /// (white itself gives lum 0, so black). Otherwise each channel goes through delta, scaled
        /// by 0.67 for bright colours and by 1.33 for dark ones.
        /// </summary>
        public static Color GetContrastColor(Color color, bool twoColors = true)
        {
            double r = color.R;
            double g = color.G;
            double b = color.B;
            var lum = 1 - (0.299 * color.R + 0.587 * color.G + 0.114 * color.B) / 255;

            if (lum < 0.5)
            {
                if (twoColors)
                    return Color.FromArgb(0, 0, 0);

                delta(ref r, 1 - BODYDIVERGE);
                delta(ref g, 1 - BODYDIVERGE);
                delta(ref b, 1 - BODYDIVERGE);
            }
            else
            {
                if (twoColors)
                    return Color.FromArgb(255, 255, 255);

                delta(ref r, 1 + BODYDIVERGE);
                delta(ref g, 1 + BODYDIVERGE);
                delta(ref b, 1 + BODYDIVERGE);
            }

            return Color.FromArgb((int)r, (int)g, (int)b);
        }

        /// <summary>
        /// Channels below 70 or above 192 become 127 instead of being scaled; values in range are
        /// multiplied by b. Because a is at most 192, the largest result is 192 times 1.33, which
        /// is 255.36, and the int cast in GetContrastColor turns that into 255.
        /// </summary>
        private static void delta(ref double a, double b)
        {
            if (a < DIVERGENCE)
            {
                a = STDDIVERGE;
                return;
            }
            if (a > MAXDIVERGE)
            {
                a = STDDIVERGE;
                return;
            }

            a *= b;
        }

        /// <summary>
        /// Any alignment other than Center, Left or Right falls back to near alignment; every
        /// result is one of the shared static formats.
        /// </summary>
        public static StringFormat GetStringFormatFromDataGridViewContentAlignment(BusinessLayer.NativeAlignment aligment)
        {
            switch (aligment)
            {
                case BusinessLayer.NativeAlignment.Center: return StringFormatCenterCenter;
                case BusinessLayer.NativeAlignment.Left: return StringFormatNearCenter;
                case BusinessLayer.NativeAlignment.Right: return StringFormatFarCenter;
                default: return StringFormatNearCenter;
            }
        }

        /// <summary>
        /// Changes the passed pen in place and returns that same pen; a null pen gives null. A
        /// style not listed leaves DashStyle as it was. Any exception while setting a property is
        /// swallowed, so the pen comes back styled only as far as it got. Dash pattern values are
        /// multiples of the pen width.
        /// </summary>
        public static Pen ProcessPen(Pen pen, LineStyle chstyle)
        {
            if (pen == null) return null;
            try
            {
                switch (chstyle)
                {
                    case BusinessLayer.LineStyle.Solid:
                        {
                            pen.DashStyle = DashStyle.Solid;
                            break;
                        }
                    case LineStyle.Custom1:
                        {
                            pen.DashStyle = DashStyle.DashDot;
                            break;
                        }
                    case LineStyle.Custom2:
                        {
                            pen.DashStyle = DashStyle.Dash;
                            break;
                        }
                    case LineStyle.Custom3:
                        {
                            pen.DashStyle = DashStyle.Custom;
                            float[] dashValues = { 2, 4, 7, 4 };
                            pen.DashPattern = dashValues;
                            break;
                        }
                    case BusinessLayer.LineStyle.Dotted:
                        {
                            pen.DashStyle = DashStyle.Custom;
                            float[] dashValues = { 0.25f, 1 };
                            pen.DashPattern = dashValues;
                            // At width 4, the Dotted pattern {0.25, 1} gives 1-pixel dashes
                            // separated by 4-pixel gaps; this replaces whatever width the pen had.
                            pen.Width = 4;
                            break;
                        }
                }
            }
            catch { }
            return pen;
        }

        /// <summary>
        /// Creates a new pen, which the caller owns and must dispose.
        /// </summary>
        public static Pen ProcessPen(Color color, int widht, LineStyle chstyle)
        {
            return ProcessPen(new Pen(color) { Width = widht }, chstyle);
        }

        public static Pen ProcessPen(LineOptions lineOptions)
        {
            return ProcessPen(lineOptions.Color, lineOptions.Width, lineOptions.LineStyle);
        }
    }

    public class PaintChartEventArgs : EventArgs
    {
        public readonly Graphics Graphics;
        public readonly Rectangle Rectangle;

        private bool drawBackground;
        public bool DrawBackground
        {
            get
            {
                return drawBackground;
            }
            set
            {
                drawBackground = value;
            }
        }

        public PaintChartEventArgs(Graphics gr, Rectangle rectangle)
        {
            Graphics = gr;
            Rectangle = rectangle;
        }
    }

    /// <summary>
    /// Brush which converted to gray by selected mode
    /// </summary>
    public class MultiModeBrush : IDisposable
    {
        /// <summary>
        /// The fade brush always holds ToGrayscale of the main colour with _fadeFactor, and the
        /// Color setter keeps the pair in step.
        /// </summary>
        readonly SolidBrush _mainBrush;
        readonly SolidBrush _fadeBrush;
        private double _fadeFactor;

        public MultiModeBrush(Color color, double fadeFactor = 2.0)
        {
            _mainBrush = new SolidBrush(color);
            _fadeFactor = fadeFactor;
            _fadeBrush = new SolidBrush(Utils.ToGrayscale(color, fadeFactor));
        }

        /// <summary>
        /// Both brushes stay owned by this object, so callers must not dispose what Get returns.
        /// </summary>
        public SolidBrush Get(bool isFade)
        {
            return !isFade ? _mainBrush : _fadeBrush;
        }

        /// <summary>
        /// The implicit conversion hands out the internal main brush, which stays usable only until
        /// this MultiModeBrush is disposed.
        /// </summary>
        public static implicit operator Brush(MultiModeBrush brush)
        {
            return brush._mainBrush;
        }

        /// <summary>
        /// Copies only the colour, with fade factor 2.0; the given brush is neither kept nor
        /// disposed.
        /// </summary>
        public static MultiModeBrush FromBrush(SolidBrush brush)
        {
            return new MultiModeBrush(brush.Color, 2.0);
        }

        public Color Color
        {
            get => _mainBrush.Color;
            set
            {
                _mainBrush.Color = value;
                _fadeBrush.Color = Utils.ToGrayscale(value, _fadeFactor);
            }
        }

        public void Dispose()
        {
            _mainBrush?.Dispose();
            _fadeBrush?.Dispose();
        }
    }

    /// <summary>
    /// Pen which converted to gray by selected mode
    /// </summary>
    public class MultiModePen : IDisposable
    {
        /// <summary>
        /// Works like MultiModeBrush for pens: the Color and Width setters update both pens, so the
        /// faded pen always matches the main one apart from its colour.
        /// </summary>
        readonly Pen _mainPen;
        readonly Pen _fadePen;
        readonly double _fadeFactor;

        public MultiModePen(Color color, int width = 1, double fadeFactor = 2.0)
        {
            _fadeFactor = fadeFactor;
            _mainPen = new Pen(color, width);
            _fadePen = new Pen(Utils.ToGrayscale(color, fadeFactor), width);
        }

        public Pen Get(bool isFade)
        {
            return !isFade ? _mainPen : _fadePen;
        }

        public static implicit operator Pen(MultiModePen pen)
        {
            return pen._mainPen;
        }

        public Color Color
        {
            get => _mainPen.Color;
            set
            {
                _mainPen.Color = value;
                _fadePen.Color = Utils.ToGrayscale(value, _fadeFactor);
            }
        }

        public float Width
        {
            get => _mainPen.Width;
            set
            {
                _mainPen.Width = value;
                _fadePen.Width = value;
            }
        }

        /// <summary>
        /// Disposes both pens, which also invalidates any pen obtained through Get or the implicit
        /// conversion.
        /// </summary>
        public void Dispose()
        {
            _mainPen?.Dispose();
            _fadePen?.Dispose();
        }
    }

    public static class FormatStringGenerator
    {
        /// <summary>
        /// One builder is shared by all calls and cleared at the start of each, so calls must not
        /// overlap across threads.
        /// </summary>
        static readonly StringBuilder stringBuilder = new StringBuilder();

        /// <summary>
        /// Appends the precision to the format, using the NumericFormat resource when format is
        /// null or empty; for example "F" with 2 gives "F2".
        /// </summary>
        public static string GetFormatWithPrecision(int precision, string format = "")
        {
            stringBuilder.Remove(0, stringBuilder.Length);
            stringBuilder.Append(string.IsNullOrEmpty(format) ? Plugins.Resources.Strings.NumericFormat : format).Append(precision);
            return stringBuilder.ToString();
        }
    }

    public class Numeric
    {
        /// <summary>
        /// Rounds to the nearest multiple of roundTo, with halves going away from zero: 7 with step
        /// 5 gives 1.4, then 1, then 5. A zero step or a zero number returns number. A result whose
        /// magnitude is below roundTo is replaced by roundTo itself, so 2 with step 5 gives 5
        /// rather than 0.
        /// </summary>
        public static decimal RoundTo(decimal number, decimal roundTo)
        {
            if (roundTo == decimal.Zero) { return number; }
            if (number == decimal.Zero) { return number; }

            decimal roundedNumber = Math.Round(number / roundTo, MidpointRounding.AwayFromZero) * roundTo;

            return Math.Abs(roundedNumber) < roundTo ? roundTo : roundedNumber;
        }

        /// <summary>
        /// The same rules in double arithmetic, so unlike the decimal overload the division and
        /// multiplication can carry binary rounding error.
        /// </summary>
        public static double RoundTo(double number, double roundTo)
        {
            if (roundTo == 0.0) { return number; }
            if (number == 0.0) { return number; }

            double roundedNumber = Math.Round(number / roundTo, MidpointRounding.AwayFromZero) * roundTo;

            return Math.Abs(roundedNumber) < roundTo ? roundTo : roundedNumber;
        }
    }
}
