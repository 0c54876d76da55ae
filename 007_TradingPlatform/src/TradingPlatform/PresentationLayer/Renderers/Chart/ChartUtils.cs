/*
 * Collects drawing and math helpers for charts: plates that mark a price on the price scale or a
 * time on the time scale, rectangle normalisation, alpha and RGB gradients, a least-squares line
 * fit with standard deviation, and time span text. The pointer methods read geometry and fonts
 * from the window's scale renderers and convert the value to a screen coordinate through the
 * window's PointsConverter unless a pixel location is given. Time span labels come from the static
 * unit strings, which can be replaced to change the wording.
 */
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public static class ChartUtils
    {
        /// <summary>
        /// Unit labels appended by ToTimeSpanString; the ms, mks and y labels start empty, so a
        /// YearDay result shows the year count without a unit.
        /// </summary>
        public static string timeSpanTimePeriodsString_s = "sec.";
        public static string timeSpanTimePeriodsString_ms = string.Empty;
        public static string timeSpanTimePeriodsString_mks = string.Empty;
        public static string timeSpanTimePeriodsString_m = "min.";
        public static string timeSpanTimePeriodsString_d = "day(s)";
        public static string timeSpanTimePeriodsString_h = "h.";
        public static string timeSpanTimePeriodsString_y = string.Empty;

        /// <summary>
        /// Smallest alpha passed as minAlpha so a lighter color never fades out completely.
        /// </summary>
        public const int MIN_LIGHTER_COLOR_ALPHA = 51;

        public static void DrawPricePointer(
            System.Drawing.Graphics gr,
            ChartWindow window,
            double yScaleValue,
            System.Drawing.SolidBrush br,
            string text,
            string additionalText,
            System.Drawing.SolidBrush textBr,
            DrawPricePointerTypeEnum type,
            System.Drawing.Font f = null,
            System.Drawing.Pen borderPen = null,
            System.Drawing.StringFormat sf = null,
            int yLocation = -1,
            System.Drawing.SolidBrush addTextBr = null)
        {
            // A NaN value has no screen position, so nothing is drawn.
            if (double.IsNaN(yScaleValue))
                return;

            // Falls back to the left price scale when the window has no right one.
            ChartPriceScaleRenderer psr = window.PriceScaleRenderer;
            if (psr == null)
                psr = window.LeftPriceScaleRenderer;

            if (f == null)
                f = psr.PriceScaleSettings.PlateFont;

            int maxTextHeight = psr.AutoScaleRect.Height;

            // The plate height is at least 12 and made even so halfH centres it exactly; a font
            // height of 13 gives 15, rounded up to 16, and halfH 8.
            int h = f.Height + 2;
            if (h < 12)
                h = 12;
            if (h % 2 != 0)
                h++;
            int halfH = h / 2;
            // A yLocation of -1 means "not given", so the y is derived from the price; any other
            // value is used as a pixel position directly.
            int y = yLocation != -1 ? yLocation : (int)window.PointsConverter.GetScreenY(yScaleValue);
            System.Drawing.Rectangle r = psr.Rectangle;
            int left = r.Left;
            int w = r.Width - 2;

            int priceChartHeight = psr.AutoScaleRect.Height;

            Rectangle rect = new System.Drawing.Rectangle(left, y - halfH, w, h);

            bool needDraw = true;
            // When the plate would start above the top margin it is moved down by the autoscale
            // height if it still overlaps the scale, otherwise it is marked not to be drawn.
            if (r.Top + maxTextHeight > rect.Top)
            {
                if (rect.Bottom > r.Top)
                    rect.Y = r.Top + priceChartHeight;
                else
                    needDraw = false;
            }
            // When the plate would run past the bottom it is pinned to the bottom edge if it
            // starts inside the scale, otherwise it is skipped.
            if (r.Bottom < y + h)
            {
                if (rect.Y < r.Bottom)
                    rect.Y = r.Bottom - h;
                else
                    needDraw = false;
            }

            // Additional text gets a second line of the same height below the main text.
            if (!string.IsNullOrEmpty(additionalText))
                rect.Height = rect.Height * 2;

            // Alert plates are always painted, even when needDraw is false: the theme's secondary
            // background, then the brush color at alpha 70, then a two-pixel line on the left
            // edge.
            if (type == DrawPricePointerTypeEnum.AlertTrackLevel)
            {
                using (SolidBrush brBack = new SolidBrush(br.Color))
                {
                    brBack.Color = Color.FromArgb(70, brBack.Color);
                    gr.FillRectangle(new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor), rect);
                    gr.FillRectangle(brBack, rect);
                    gr.DrawLine(new Pen(br) { Width = 2 }, rect.X + 1, rect.Y, rect.X + 1, rect.Bottom);
                }
            }
            else
            {
                if (needDraw)
                    gr.FillRectangle(br, rect);
            }

            // Text is only drawn when a background brush exists; missing text and second-line
            // brushes fall back to the theme text color and the main text brush.
            if (br != null && !string.IsNullOrEmpty(text))
            {
                Brush textBrush = textBr;
                if (textBrush == null)
                    textBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);

                Brush textBorBrush = addTextBr;
                if (textBorBrush == null)
                    textBorBrush = textBrush;

                if (sf == null)
                    sf = Utils.StringFormatNearCenter;

                // The text box keeps the single-line height h, so moving it down by its own height
                // places the additional text on the second line.
                Rectangle textRect = new System.Drawing.Rectangle(
                        rect.X + 2,
                        rect.Y,
                        rect.Width - 3,
                        h);
                if (type == DrawPricePointerTypeEnum.AlertTrackLevel)
                {
                    gr.DrawString(text, f, textBrush, textRect, sf);

                    if (!string.IsNullOrEmpty(additionalText))
                    {
                        textRect.Y += textRect.Height;
                        gr.DrawString(additionalText, f, textBorBrush, textRect, sf);
                    }
                }
                else
                {
                    if (needDraw)
                    {
                        gr.DrawString(text, f, textBrush, textRect, sf);

                        if (!string.IsNullOrEmpty(additionalText))
                        {
                            textRect.Y += textRect.Height;
                            gr.DrawString(additionalText, f, textBorBrush, textRect, sf);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Draws a plate on the time scale centred on the time's x position, wide enough for the
        /// text plus 5 pixels and as tall as the scale.
        /// </summary>
        public static void DrawTimePointer(
            System.Drawing.Graphics gr,
            ChartWindow window,
            double xScaleValue,
            System.Drawing.SolidBrush br,
            string text,
            System.Drawing.SolidBrush textBr,
            System.Drawing.Font f = null,
            System.Drawing.Pen borderPen = null,
            System.Drawing.StringFormat sf = null,
            int xLocation = -1)
        {
            if (double.IsNaN(xScaleValue))
                return;

            ChartTimeScaleRenderer tsr = window.WindowsContainer.timeScaleRenderer;
            System.Drawing.Rectangle r = tsr.Rectangle;

            if (f == null)
                f = tsr.settings.PlateFont;
            int w = (int)gr.MeasureString(text, f).Width + 5;
            int h = r.Height;
            int x = xLocation != -1 ? xLocation : (int)window.PointsConverter.GetScreenX(xScaleValue);

            // The plate is centred on x, then slid back inside the scale if it pokes out while x
            // itself is still within the scale.
            Rectangle rect = new System.Drawing.Rectangle(x - w / 2, r.Top, w, h);

            if (rect.Left < r.Left && x >= r.Left)
                rect.X = r.Left;
            if (rect.Right > r.Right && x < r.Right)
                rect.X = r.Right - rect.Width;

            // A plate that still does not fit fully inside the scale, because x is outside it, is
            // not drawn at all.
            if (rect.Left >= r.Left && rect.Right <= r.Right)
            {
                using (SolidBrush brBack = new SolidBrush(br.Color))
                {
                    brBack.Color = Color.FromArgb(70, brBack.Color);
                    gr.FillRectangle(new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor), rect);
                    gr.FillRectangle(brBack, rect);
                }

                if (br != null && !string.IsNullOrEmpty(text))
                {
                    Brush textBrush = textBr;
                    if (textBrush == null)
                        textBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);

                    if (sf == null)
                        sf = Utils.StringFormatCenterCenter;

                    Rectangle textRect = rect;
                    textRect.Y += 2;
                    textRect.Height -= 2;

                    gr.DrawString(text, f, textBrush, textRect, sf);
                }
            }
        }

        /// <summary>
        /// Normalises a rectangle with negative width or height into one with its top-left corner
        /// at the smaller coordinates and positive size.
        /// </summary>
        public static Rectangle AbsRectangle(Rectangle rect)
        {
            return new Rectangle(
                    System.Math.Min(rect.Left, rect.Right),
                    System.Math.Min(rect.Top, rect.Bottom),
                    System.Math.Abs(rect.Left - rect.Right),
                    System.Math.Abs(rect.Top - rect.Bottom));
        }

        /// <summary>
        /// Scales the source alpha by where value lies between min and max; with min 0, max 10,
        /// value 5 and source alpha 200 the alpha is 100, clamped up to minAlpha if smaller, and a
        /// zero range keeps the full alpha.
        /// </summary>
        public static Color GetLighterColor(double min, double max, double value, Color srcColor, int minAlpha)
        {
            double den = max - min;
            double gradientRatio = den == 0 ? 1 : (value - min) / den;
            int colorA = (int)(srcColor.A * gradientRatio);
            if (colorA > 255)
                colorA = 255;
            else if (colorA < minAlpha)
                colorA = minAlpha;
            return Color.FromArgb(colorA, srcColor.R, srcColor.G, srcColor.B);
        }

        /// <summary>
        /// Fits y = A·x + B by least squares over rows of [x, y] and adds the sample standard
        /// deviation of y; for points (1,2), (2,4), (3,6) it gives A 2, B 0 and Sigma 2.
        /// </summary>
        public static LinearRegressionCoefficients CalculateLinearRegression(double[][] data)
        {
            // Only the first row is checked for null, so every row must hold at least two values.
            if (data.Length == 0 || data[0] == null)
                return null;

            double avgX = 0, x = 0,
                avgXY = 0,
                avgXX = 0,
                avgY = 0,
                y = 0,
                sigma = 0;
            LinearRegressionCoefficients result = new LinearRegressionCoefficients();

            for (int i = 0; i < data.Length; i++)
            {
                x = data[i][0];
                y = data[i][1];

                avgX += x;
                avgY += y;
                avgXY += x * y;
                avgXX += x * x;
                sigma += y;
            }
            avgX /= data.GetLength(0);
            avgY /= data.GetLength(0);
            avgXY /= data.GetLength(0);
            avgXX /= data.GetLength(0);

            // Returns null when the x mean is zero, because B divides by it, or when all x values
            // are equal, which also covers a single point and keeps the n - 1 divisor from being
            // zero.
            if (avgX == 0 || avgX * avgX - avgXX == 0)
                return null;

            // Slope from the means: (mean(x)·mean(y) − mean(xy)) / (mean(x)² − mean(x²)); the
            // intercept then follows from mean(xy) = A·mean(x²) + B·mean(x).
            result.A = (avgX * avgY - avgXY) / (avgX * avgX - avgXX);
            result.B = (avgXY - result.A * avgXX) / avgX;

            sigma /= data.GetLength(0);
            foreach (double[] value in data) // Calculate Standard Deviation.
            {
                y = value[1];
                result.Sigma += ((y - sigma) * (y - sigma));
            }
            // Divides by n - 1, giving the sample rather than population deviation.
            result.Sigma /= (data.GetLength(0) - 1);
            result.Sigma = System.Math.Sqrt(result.Sigma);

            return result;
        }

        /// <summary>
        /// Builds space-separated parts and trims only trailing spaces, so empty leading parts
        /// still leave leading or doubled spaces; for example 0 days 2 hours in All gives " 2 h.".
        /// </summary>
        public static string ToTimeSpanString(TimeSpan span, TimeSpanFormat format = TimeSpanFormat.All)
        {
            string result = null;

            switch (format)
            {
                case TimeSpanFormat.All:
                    result = string.Format("{0} {1} {2} {3} {4}",
                        span.Days > 0 ? string.Format("{0} {1}", span.Days, timeSpanTimePeriodsString_d) : string.Empty,
                        span.Hours > 0 ? string.Format("{0} {1}", span.Hours, timeSpanTimePeriodsString_h) : string.Empty,
                        span.Minutes > 0 ? string.Format("{0} {1}", span.Minutes, timeSpanTimePeriodsString_m) : string.Empty,
                        span.Seconds > 0 ? string.Format("{0} {1}", span.Seconds, timeSpanTimePeriodsString_s) : string.Empty,
                        string.Empty);
                    break;
                case TimeSpanFormat.YearDay:
                    result = string.Format("{0} {1}",
                        span.Days > 0 ? string.Format("{0} {1}", span.Days / 364, timeSpanTimePeriodsString_y) : string.Empty,
                        span.Days > 0 ? string.Format("{0} {1}", span.Days % 364, timeSpanTimePeriodsString_d) : string.Empty);
                    break;
                case TimeSpanFormat.DayHour:
                    result = string.Format("{0} {1}",
                        span.Days > 0 ? string.Format("{0} {1}", span.Days, timeSpanTimePeriodsString_d) : string.Empty,
                        span.Hours > 0 ? string.Format("{0} {1}", span.Hours, timeSpanTimePeriodsString_h) : string.Empty);
                    break;
                case TimeSpanFormat.HourMinute:
                    result = string.Format("{0} {1}",
                        string.Format("{00:00}", span.Hours),
                        string.Format("{00:00}", span.Minutes));
                    break;
                case TimeSpanFormat.MinuteSecond:
                    result = string.Format("{0} {1}",
                        string.Format("{00:00}", span.Minutes),
                        string.Format("{00:00}", span.Seconds));
                    break;
            }

            return result.TrimEnd(' ');
        }

        /// <summary>
        /// Colors are read from indexes 1 to 3 as R, G and B; index 0 is not used here and alpha
        /// comes from a separately. percent runs 0 to 100 and is clamped, so 50 between red 0 and
        /// red 200 gives 100.
        /// </summary>
        public static SolidBrush GetGradientColor(int[] color1, int[] color2, double percent, int a)
        {
            percent /= 100;
            if (percent > 1)
                percent = 1;
            else if (percent < 0)
                percent = 0;

            double r = color1[1] + percent * (color2[1] - color1[1]);
            double g = color1[2] + percent * (color2[2] - color1[2]);
            double b = color1[3] + percent * (color2[3] - color1[3]);

            return new SolidBrush(Color.FromArgb(a, (int)r, (int)g, (int)b));
        }
    }
}
