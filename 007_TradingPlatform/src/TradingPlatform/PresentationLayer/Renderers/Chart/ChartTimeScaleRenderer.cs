/*
 * Draws the chart's horizontal time axis and turns drags on it into zoom commands. Draw picks a
 * label spacing in seconds with CalculateStepMin and walks the visible bars from right to left to
 * decide which bars get a label. It sorts the candidates into eight buckets by separator type,
 * then draws the buckets from Session down to None. Labels in higher buckets therefore claim
 * pixels first, and TryReserveSpace drops any text that would overlap them. A left-button press
 * inside the scale starts a drag whose horizontal movement zooms in or out, and release ends it.
 * The static CheckDateChangeType turns a hidden separator type into a finer one that can be shown.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
    using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;

    public class ChartTimeScaleRenderer : ChartBaseScaleRenderer
    {
        /// <summary>
        /// Thirty days of 1440 minutes each; dividing a step by 60 and then by this value gives the
        /// step in months.
        /// </summary>
        private const int MinutesInMonth = 43200;
        /// <summary>
        /// Candidate label spacings in seconds, in ascending order. CalculateStepMin takes the
        /// first one that spans enough pixels, and the Draw branches compare the result with 86400,
        /// one day.
        /// </summary>
        private static readonly int[] StepSeconds = new int[]
        {
            1,
            5,
            15,
            30,
            60,
            300,
            900,
            1800,
            3600,
            14400,
            43200,
            86400,
            172800,
            259200,
            345600,
            432000,
            864000,
            2592000,
            5184000,
            7776000,
            25920000
        };

        /// <summary>
        /// Formats labels on tick-period charts; it is public, so callers can replace the default
        /// set in the constructor.
        /// </summary>
        public Func<DateTime, string> GetFormatedTickScale;
        public ChartTimeScaleRendererSettings settings;
        /// <summary>
        /// Draw recomputes only Width on each call. The mouse handlers and context menu hit-test
        /// against this rectangle, and the label code uses its left edge as a cut-off.
        /// </summary>
        public Rectangle Rectangle;
        public int TIMESCALE_HEIGHT = 20;
        /// <summary>
        /// Anchor of the current drag; it moves to the latest position after each zoom step, so
        /// each further zoom needs another 15 pixels of movement.
        /// </summary>
        private Point mouseDownLocation;
        protected readonly Chart chart;
        private 너.ScaleDragState mouseState;

        public ChartTimeScaleRenderer(Chart chart, ChartTimeScaleRendererSettings settings)
            : base(settings)
        {
            this.settings = settings;
            this.chart = chart;
            this.GetFormatedTickScale = new Func<DateTime, string>(TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedLongTimeWithMilliseconds);
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            // When the padding takes up the whole window width, the width computed below would be
            // at most one pixel, so nothing is drawn.
            if (window.Rectangle.Width <= window.PaddingRight)
            {
                return;
            }
            this.Rectangle.Width = window.Rectangle.Width - window.PaddingRight + 1;
            gr.FillRectangle(this.settings.scaleBackBrush, this.Rectangle);
            gr.DrawLine(this.settings.scaleAxisPen, this.Rectangle.X, this.Rectangle.Y, this.Rectangle.Right - 1, this.Rectangle.Y);
            // The background and axis line are drawn for any series, but labels, ticks and grid
            // lines only for a ChartCashItemSeries.
            if (!(this.Series is ChartCashItemSeries item))
            {
                return;
            }
            // The clip covers the client width over the full container height, so the grid lines
            // drawn below can cross every stacked window while staying inside the client area
            // horizontally.
            gr.SetClip(new Rectangle(window.ClientRectangle.Location, new Size(window.ClientRectangle.Width, window.WindowsContainer.Rectangle.Height)));
            StringFormat stringFormat = new StringFormat
            {
                Alignment = StringAlignment.Center,
                LineAlignment = StringAlignment.Near
            };
            List<ChartCashItemSeriesCacheScreenData> chartScreenData = item.ChartScreenData;
            // One bucket per separator type, filled by the switch below: 0 None, 1 Minute, 2 Hour,
            // 3 Day, 4 Week, 5 Month, 6 Year, 7 Session.
            List<ChartTimeScaleRendererItem>[] array = new List<ChartTimeScaleRendererItem>[8];
            for (int i = 0; i < array.Length; i++)
            {
                array[i] = new List<ChartTimeScaleRendererItem>();
            }
            // One flag per pixel of scale width, marking the pixels already covered by drawn label
            // text.
            bool[] array2 = new bool[this.Rectangle.Width];
            // num is the extra width in pixels added to each measured label, and pixelsStep is the
            // minimum label spacing in pixels used by both step modes.
            int num = 6;
            int pixelsStep = 50;
            // num2 is the label step in seconds; a value of 0 means labels are spaced by pixel
            // distance and separators instead of by time.
            int num2 = -1;
            Period period = item.CashItem.historicalData.Aggregation.GetPeriod;
            // The period length in seconds, counting 10,000,000 ticks per second.
            long num3 = period.Ticks / 10000000L;
            if (item.CashItem.historicalData.Aggregation.TimeScaleType == (TimeScaleType)1)
            {
                if (item.CashItem.historicalData.Aggregation is HistoryAggregationTime)
                {
                    num2 = ChartTimeScaleRenderer.CalculateStepMin(period, (int)window.XScale, num3, pixelsStep);
                }
                else
                {
                    // Non-time aggregations under this scale type get step 0, which the loop
                    // treats as pixel-based spacing.
                    num2 = 0;
                }
            }
            else
            {
                num2 = ChartTimeScaleRenderer.CalculateStepMin(period, (int)window.XScale, num3, pixelsStep);
            }
            int num4 = (int)window.XScale;
            // The walk starts at the client area's right edge. Each bar moves xPoint left by one
            // XScale, and the bar's center lies half a step to the left of xPoint.
            double xPoint = window.ClientRectangle.Right;
            int num5 = 0;
            for (int j = chartScreenData.Count - 1; j >= 0; j--)
            {
                ChartCashItemSeriesCacheScreenData chartCashItemSeriesCacheScreenData = chartScreenData[j];
                DateTime dateTime = chartScreenData[j].DateTime;
                // For example, with the right edge at 800 and XScale 10, the newest bar centers at
                // 795 and the next one at 785.
                int xPoint2 = (int)Math.Floor(xPoint - (double)window.XScale / 2.0);
                bool flag = false;
                if (num2 == 0)
                {
                    // With step 0, a bar is labelled when it carries a separator or lies more than
                    // 50 pixels from the previous label. num5 starts at 0, so the first distance
                    // is measured from x = 0.
                    if (chartCashItemSeriesCacheScreenData.DateSeparatorType != 0 || Math.Abs(xPoint2 - num5) > pixelsStep)
                    {
                        flag = true;
                        num5 = xPoint2;
                    }
                }
                else if (num2 == num3)
                {
                    // The step equals one bar, so every bar is labelled.
                    flag = true;
                }
                else if (num2 < 86400)
                {
                    // Intraday step: a bar is labelled when its seconds since midnight are a
                    // multiple of the step. For example, step 900 labels 09:15:00 but not
                    // 09:20:00, and any bar carrying a separator is labelled as well.
                    flag = ((dateTime.Hour * 60 * 60) + (dateTime.Minute * 60) + dateTime.Second) % num2 == 0;
                    if (!flag && chartCashItemSeriesCacheScreenData.DateSeparatorType != 0)
                    {
                        flag = true;
                    }
                }
                else if (num2 == 86400)
                {
                    // With a step of exactly one day, only bars that carry a separator get labels.
                    flag = chartCashItemSeriesCacheScreenData.DateSeparatorType != 0;
                }
                else if (chartCashItemSeriesCacheScreenData.DateSeparatorType != 0 && chartCashItemSeriesCacheScreenData.DateSeparatorType != DateSeparatorType.Day)
                {
                    // For steps longer than a day, any separator other than a day separator is
                    // labelled before the calendar tests below are reached.
                    flag = true;
                }
                else if (period >= Period.MONTH1)
                {
                    // The step in months is num2/60/43200. For example, step 5184000 s gives 2, so
                    // every even month is labelled.
                    flag = dateTime.Month % (num2 / 60 / MinutesInMonth) == 0;
                }
                else if (period >= Period.DAY1)
                {
                    // The step in days is num2/60/1440, the same as num2/86400. For example, step
                    // 172800 gives 2, so days divisible by 2 are labelled.
                    flag = dateTime.Day % (num2 / 60 / 1440) == 0;
                }
                else
                {
                    // Intraday bars with a multi-day step are labelled only at day separators
                    // whose day number divides by the day step; for example, step 172800 (two
                    // days) labels day 10 but not day 11.
                    flag = dateTime.Day % (num2 / 60 / 1440) == 0 && chartCashItemSeriesCacheScreenData.DateSeparatorType == DateSeparatorType.Day;
                }
                if (flag)
                {
                    string text = string.Empty;
                    Font scaleFont = this.settings.ScaleFont;
                    // This is the default bucket. Each case replaces it, so a separator value not
                    // handled by the switch leaves the label in bucket 0 with empty text.
                    List<ChartTimeScaleRendererItem> list = array[0];
                    DateSeparatorType dateSeparatorType = chartCashItemSeriesCacheScreenData.DateSeparatorType;
                    switch (dateSeparatorType)
                    {
                        case DateSeparatorType.None:
                            if (period < Period.TICK1 || period.BasePeriod == (BasePeriod)1)
                            {
                                text = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedLongTime(dateTime);
                            }
                            else if (period == Period.TICK1)
                            {
                                text = this.GetFormatedTickScale(dateTime);
                            }
                            else if (period >= Period.YEAR1)
                            {
                                text = dateTime.AddDays(2.0).ToString(g.qf.넄넆(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.CultureInfo);
                            }
                            else if (period >= Period.MONTH1)
                            {
                                text = dateTime.AddDays(2.0).ToString(g.qf.넄냨(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.CultureInfo);
                            }
                            else if (period >= Period.DAY1)
                            {
                                // Daily bars use a date the chart corrects from the bar's UTC time
                                // and its right time, which FormatDate then formats.
                                text = this.FormatDate(chart.GetCorrectDateForDailyBar(chartCashItemSeriesCacheScreenData.DateTimeUTC, chartCashItemSeriesCacheScreenData.TimeRight));
                            }
                            else
                            {
                                text = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedShortTime(dateTime);
                            }
                            list = array[0];
                            break;
                        case DateSeparatorType.Minute:
                            text = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedShortTime(dateTime);
                            list = array[1];
                            break;
                        case DateSeparatorType.Hour:
                            text = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedShortTime(dateTime);
                            list = array[2];
                            break;
                        case DateSeparatorType.Day:
                            text = this.FormatDate(dateTime);
                            list = array[3];
                            break;
                        case DateSeparatorType.Week:
                            if (period >= Period.DAY1)
                            {
                                text = this.FormatDate(chart.GetCorrectDateForDailyBar(chartCashItemSeriesCacheScreenData.DateTimeUTC, chartCashItemSeriesCacheScreenData.TimeRight));
                            }
                            else
                            {
                                text = this.FormatDate(dateTime);
                            }
                            list = array[4];
                            break;
                        case DateSeparatorType.Month:
                            text = dateTime.ToString(g.qf.넄냨(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.CultureInfo);
                            list = array[5];
                            break;
                        case DateSeparatorType.Year:
                            text = dateTime.ToString(g.qf.넄넆(), TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.CultureInfo);
                            list = array[6];
                            break;
                        case DateSeparatorType.Session:
                            text = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.GetFormatedShortTime(dateTime);
                            list = array[7];
                            break;
                    }
                    // The label width is the measured text width plus 6 pixels, centered on the
                    // bar. For example, 40-pixel text gives num6 = 46, so the label spans xPoint2
                    // - 23 to xPoint2 + 23.
                    int num6 = (int)Math.Round((double)gr.MeasureString(text, scaleFont).Width) + num;
                    int num7 = xPoint2 + num6 / 2;
                    int num8 = xPoint2 - num6 / 2;
                    // A label that would start left of the scale is dropped. xPoint must still
                    // move left here, because continue skips the decrement at the end of the loop.
                    if (num8 < this.Rectangle.Left)
                    {
                        xPoint -= (double)num4;
                        continue;
                    }
                    list.Add(new ChartTimeScaleRendererItem(dateSeparatorType, num8, num7, text, xPoint2)
                    {
                        SessionName = chartCashItemSeriesCacheScreenData.SessionName
                    });
                }
                xPoint -= (double)num4;
            }
            // Buckets are drawn from Session down to None, so labels in higher buckets reserve
            // pixels first and an overlapping label in a lower bucket loses its text.
            for (int k = array.Length - 1; k >= 0; k--)
            {
                List<ChartTimeScaleRendererItem> list = array[k];
                for (int l = 0; l < list.Count; l++)
                {
                    // Every candidate gets a 3-pixel tick and, when the grid is visible, a
                    // vertical line through each window, even if its text is dropped later.
                    gr.DrawLine(this.settings.scaleAxisPen, list[l].X, this.Rectangle.Y, list[l].X, this.Rectangle.Y + 3);
                    if (this.settings.ScaleGridVisibility)
                    {
                        for (int m = 0; m < windowsContainer.Windows.Count; m++)
                        {
                            gr.DrawLine(this.settings.scaleGridPen, list[l].X, windowsContainer.Windows[m].ClientRectangle.Y, list[l].X, windowsContainer.Windows[m].ClientRectangle.Bottom);
                        }
                    }
                    if (ChartTimeScaleRenderer.TryReserveSpace(list[l], array2))
                    {
                        // A 17-pixel box centered on X. The text is skipped when this box touches
                        // or passes the scale's left edge, although its pixels have already been
                        // reserved.
                        Rectangle rectangle = new Rectangle(list[l].X - 8, this.Rectangle.Y + 1, 17, 17);
                        if (rectangle.Left <= this.Rectangle.Left)
                        {
                            continue;
                        }
                        bool drawBold = false;
                        // Bold marks separators that are coarser than the chart's period. Below
                        // daily, Day through Year are bold; from daily up to monthly, Month and
                        // Year; monthly and above, Year only. Non-time aggregations never draw
                        // bold.
                        if (item.CashItem.historicalData.Aggregation is HistoryAggregationTime historyAggregationTime)
                        {
                            if (historyAggregationTime.Period < Period.DAY1)
                            {
                                drawBold = ((list[l].DateSeparatorType == DateSeparatorType.Day || list[l].DateSeparatorType == DateSeparatorType.Week) || list[l].DateSeparatorType == DateSeparatorType.Month) || list[l].DateSeparatorType == DateSeparatorType.Year;
                            }
                            else if (historyAggregationTime.Period < Period.MONTH1)
                            {
                                drawBold = list[l].DateSeparatorType == DateSeparatorType.Month || list[l].DateSeparatorType == DateSeparatorType.Year;
                            }
                            else
                            {
                                drawBold = list[l].DateSeparatorType == DateSeparatorType.Year;
                            }
                        }
                        gr.DrawString(list[l].Text, drawBold ? this.settings.BoldScaleFont : this.settings.ScaleFont, this.settings.scaleTextBrush, list[l].X, this.Rectangle.Y + 4, stringFormat);
                    }
                }
            }
            // Clears the clip set above, so later drawing on the same Graphics is not limited by
            // it.
            gr.ResetClip();
        }

        /// <summary>
        /// Formats the date with the settings' pattern and the platform culture; when the weekday
        /// option is on, it puts the culture's abbreviated day name and a fixed joining string in
        /// front.
        /// </summary>
        private string FormatDate(DateTime a)
        {
            string text = a.ToString(this.settings.DateFormatPattern, TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.CultureInfo);
            if (this.settings.ShowTheDayOfWeek)
            {
                text = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.GetAbbreviatedDayName(a.DayOfWeek) + g.qf.냝() + text;
            }
            return text;
        }

        /// <summary>
        /// Returns the first StepSeconds entry whose pixel spacing, step / secondsInPeriod *
        /// xScale, reaches stepPixel, or the largest entry if none does, and never less than one
        /// bar's length. For example, 1-minute bars (60 s) at xScale 5 with stepPixel 50: 300 gives
        /// 25 pixels and 900 gives 75, so 900 is chosen.
        /// </summary>
        protected static int CalculateStepMin(Period currentPeriod, int xScale, long secondsInPeriod, int stepPixel)
        {
            int num = -1;
            for (int i = 0; i < ChartTimeScaleRenderer.StepSeconds.Length; i++)
            {
                if ((double)ChartTimeScaleRenderer.StepSeconds[i] / (double)secondsInPeriod * xScale >= stepPixel)
                {
                    num = ChartTimeScaleRenderer.StepSeconds[i];
                    break;
                }
            }
            if (num == -1)
            {
                int[] array = ChartTimeScaleRenderer.StepSeconds;
                num = array[array.Length - 1];
            }
            // A step shorter than one bar is raised to the bar's length, and Draw's num2 == num3
            // branch then labels every bar.
            if (num < secondsInPeriod)
            {
                num = (int)secondsInPeriod;
            }
            return num;
        }

        /// <summary>
        /// Changes a separator type whose visibility setting is off into the next finer type the
        /// screen data allows, recursing until it reaches a visible type or one it cannot change.
        /// The chain is Year to Month, Month to Week (when isWeekSeparator is set) or Day, Week to
        /// Day, Day to Hour and Hour to Minute, giving None when the finer type is not allowed. For
        /// example, with Month and Week hidden, isWeekSeparator set and Day visible, Month becomes
        /// Week and then Day. Visible types and types outside the switch come back unchanged.
        /// </summary>
        public static DateSeparatorType CheckDateChangeType(DateSeparatorType dateSeparatorType, ChartCashItemSeriesCacheScreenDataStorage screenData, ChartTimeScaleRendererSettings settings, bool isWeekSeparator)
        {
            DateSeparatorType dateSeparatorType2 = dateSeparatorType;
            switch (dateSeparatorType)
            {
                case DateSeparatorType.Week:
                    if (!settings.WeekSeparatorSettings.Visibility)
                    {
                        if (screenData.AllowDisplayDaySeparators)
                        {
                            dateSeparatorType2 = DateSeparatorType.Day;
                            dateSeparatorType2 = ChartTimeScaleRenderer.CheckDateChangeType(dateSeparatorType2, screenData, settings, isWeekSeparator);
                        }
                        else
                        {
                            dateSeparatorType2 = DateSeparatorType.None;
                        }
                    }
                    break;
                case DateSeparatorType.Month:
                    if (!settings.MonthSeparatorSettings.Visibility)
                    {
                        if (isWeekSeparator)
                        {
                            dateSeparatorType2 = DateSeparatorType.Week;
                            dateSeparatorType2 = ChartTimeScaleRenderer.CheckDateChangeType(dateSeparatorType2, screenData, settings, isWeekSeparator);
                        }
                        else if (screenData.AllowDisplayDaySeparators)
                        {
                            dateSeparatorType2 = DateSeparatorType.Day;
                            dateSeparatorType2 = ChartTimeScaleRenderer.CheckDateChangeType(dateSeparatorType2, screenData, settings, isWeekSeparator);
                        }
                        else
                        {
                            dateSeparatorType2 = DateSeparatorType.None;
                        }
                    }
                    break;
                case DateSeparatorType.Year:
                    // A hidden year stays Year when month separators are not allowed, instead of
                    // becoming None.
                    if (!settings.YearSeparatorSettings.Visibility && screenData.AllowDisplayMonthSeparators)
                    {
                        dateSeparatorType2 = DateSeparatorType.Month;
                        dateSeparatorType2 = ChartTimeScaleRenderer.CheckDateChangeType(dateSeparatorType2, screenData, settings, isWeekSeparator);
                    }
                    break;
                case DateSeparatorType.Day:
                    if (!settings.DaySeparatorSettings.Visibility)
                    {
                        if (screenData.AllowDisplayHourSeparators)
                        {
                            dateSeparatorType2 = DateSeparatorType.Hour;
                            dateSeparatorType2 = ChartTimeScaleRenderer.CheckDateChangeType(dateSeparatorType2, screenData, settings, isWeekSeparator);
                        }
                        else
                        {
                            dateSeparatorType2 = DateSeparatorType.None;
                        }
                    }
                    break;
                case DateSeparatorType.Hour:
                    if (!settings.HourSeparatorSettings.Visibility)
                    {
                        if (screenData.AllowDisplayMinSeparators)
                        {
                            // Minute is returned without checking its own visibility, which ends
                            // the chain.
                            dateSeparatorType2 = DateSeparatorType.Minute;
                        }
                        else
                        {
                            dateSeparatorType2 = DateSeparatorType.None;
                        }
                    }
                    break;
            }
            return dateSeparatorType2;
        }

        /// <summary>
        /// Returns the scale font height plus 4 pixels; if any exception occurs, for example
        /// because the font is null, it falls back to the rectangle's current height.
        /// </summary>
        public int GetPreferredHeight()
        {
            try
            {
                int num = this.settings.ScaleFont.Height;
                int num2 = this.settings.ScaleFont.Height;
                if (num < num2)
                {
                    num = num2;
                }
                return num + 4;
            }
            catch (Exception)
            {
                return this.Rectangle.Height;
            }
        }

        /// <summary>
        /// Clamps the item's borders to the array, changing the item itself. It rejects the item
        /// when its left border lies past the last pixel, or when its end pixels or interior pixels
        /// are taken; otherwise it marks LeftBorder through RightBorder - 1 as used. For example,
        /// in a 100-pixel array a span of 90 to 120 is clamped to 90..99 and marks pixels 90..98.
        /// </summary>
        private static bool TryReserveSpace(ChartTimeScaleRendererItem a, bool[] b)
        {
            if (a.LeftBorder > b.Length - 1)
            {
                return false;
            }
            if (a.LeftBorder < 0)
            {
                a.LeftBorder = 0;
            }
            if (a.RightBorder < 0)
            {
                a.RightBorder = 0;
            }
            if (a.RightBorder > b.Length - 1)
            {
                a.RightBorder = b.Length - 1;
            }
            if (b[a.LeftBorder] || b[a.RightBorder])
            {
                return false;
            }
            for (int i = a.LeftBorder + 1; i < a.RightBorder - 1; i++)
            {
                if (b[i])
                {
                    return false;
                }
            }
            for (int j = a.LeftBorder; j < a.RightBorder; j++)
            {
                b[j] = true;
            }
            return true;
        }

        public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
        {
            // Only the button value 1048576 can start a drag; other buttons, and any press while
            // the scale is hidden, return false.
            if (!this.Visible || (int)e.Button != 1048576)
            {
                return false;
            }
            // The state is reset on every press that passes the check above, so a press outside
            // the scale never leaves a drag active.
            this.mouseState = 너.ScaleDragState.None;
            if (this.Rectangle.Contains(e.Location))
            {
                this.mouseState = 너.ScaleDragState.Dragging;
                this.mouseDownLocation = e.Location;
                // Asks for mouse capture so the drag can continue when the pointer leaves the
                // rectangle.
                e.NeedMouseCapture = true;
                return true;
            }
            return false;
        }

        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
        {
            if (!this.Visible)
            {
                return false;
            }
            if (this.mouseState == 너.ScaleDragState.Dragging)
            {
                int x = this.mouseDownLocation.X;
                int num = e.Location.X - x;
                // For example, pressing at x 100 and moving to 120 gives 20 > 15, so one zoom-in
                // runs and the anchor becomes 120; moving next to 110 gives -10 and no zoom.
                if (Math.Abs(num) > 15)
                {
                    if (num > 0)
                    {
                        chart.CommandProcessor.ExecuteCommand(new ZoomInChartCommand(chart, false, false));
                    }
                    else
                    {
                        chart.CommandProcessor.ExecuteCommand(new ZoomOutChartCommand(chart, false, false));
                    }
                    this.mouseDownLocation = e.Location;
                }
                // While dragging, every move requests a redraw and returns true, whether or not it
                // zoomed.
                e.NeedRedraw = true;
                return true;
            }
            return base.ProcessMouseMove(e);
        }

        public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
        {
            // Ends any drag and returns false, even when a drag was in progress.
            this.mouseState = 너.ScaleDragState.None;
            base.ProcessMouseUp(e);
            return false;
        }

        public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chartBase)
        {
            // Falls back to the base menu when the scale is hidden, the click is outside it, or
            // the chart base is not a Chart.
            if (!this.Visible || !this.Rectangle.Contains(e.Location) || !(chartBase is Chart))
            {
                return base.GetContextMenu(e, chartBase);
            }
            // One command item per allowed separator type, in the fixed order Minute, Hour, Day,
            // Week, Month, Year, Session.
            List<NativeMenuItem> list = new List<NativeMenuItem>();
            if (this.settings.MinuteSeparatorSettings.Allowed)
            {
                list.Add(new ShowTimeSeparatorChartCommand(this.chart, DateSeparatorType.Minute).ToNativeMenuItem(this.chart.CommandProcessor));
            }
            if (this.settings.HourSeparatorSettings.Allowed)
            {
                list.Add(new ShowTimeSeparatorChartCommand(this.chart, DateSeparatorType.Hour).ToNativeMenuItem(this.chart.CommandProcessor));
            }
            if (this.settings.DaySeparatorSettings.Allowed)
            {
                list.Add(new ShowTimeSeparatorChartCommand(this.chart, DateSeparatorType.Day).ToNativeMenuItem(this.chart.CommandProcessor));
            }
            if (this.settings.WeekSeparatorSettings.Allowed)
            {
                list.Add(new ShowTimeSeparatorChartCommand(this.chart, DateSeparatorType.Week).ToNativeMenuItem(this.chart.CommandProcessor));
            }
            if (this.settings.MonthSeparatorSettings.Allowed)
            {
                list.Add(new ShowTimeSeparatorChartCommand(this.chart, DateSeparatorType.Month).ToNativeMenuItem(this.chart.CommandProcessor));
            }
            if (this.settings.YearSeparatorSettings.Allowed)
            {
                list.Add(new ShowTimeSeparatorChartCommand(this.chart, DateSeparatorType.Year).ToNativeMenuItem(this.chart.CommandProcessor));
            }
            if (this.settings.SessionSeparatorSettings.Allowed)
            {
                list.Add(new ShowTimeSeparatorChartCommand(this.chart, DateSeparatorType.Session).ToNativeMenuItem(this.chart.CommandProcessor));
            }
            // The built list replaces the empty array passed to the constructor.
            return new NativeContextMenu(new NativeMenuItem[0])
            {
                Items = list
            };
        }
    }
}
