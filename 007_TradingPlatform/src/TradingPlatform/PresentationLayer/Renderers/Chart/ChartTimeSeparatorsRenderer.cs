/*
 * Draws the vertical time separators (session, year, month, week, day, hour, minute) and their
 * labels across every window of a chart container. Draw walks the main series' screen bars from
 * newest to oldest, placing each one XScale pixels left of the previous. For each bar it chooses
 * at most one separator style from the bar's separator flags, the chart period and the visibility
 * settings, then passes it to DrawSeparator. DrawSeparator strokes the line through all windows
 * and, if labels are on, paints a small label box at the bottom of the main window. The Graphics
 * clip is set for the whole walk and always reset afterwards.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using BusinessLayer;

    public class ChartTimeSeparatorsRenderer : ChartBaseRenderer
    {
        /// <summary>
        /// Chart whose MainCashItemSeries and MainWindow are read on every Draw.
        /// </summary>
        protected readonly Chart chart;
        /// <summary>
        /// Per-separator-type settings plus the shared ScaleFont used to measure and draw labels.
        /// </summary>
        public ChartTimeScaleRendererSettings settings;

        public ChartTimeSeparatorsRenderer(Chart chart, ChartTimeScaleRendererSettings settings)
            : base()
        {
            this.chart = chart;
            this.settings = settings;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            try
            {
                ChartCashItemSeries cashItemSeries = this.chart.MainCashItemSeries;
                // Clips horizontally to this window but vertically to the full container height,
                // so separator lines can run through every stacked window.
                gr.SetClip(new Rectangle(window.ClientRectangle.Location, new Size(window.ClientRectangle.Width, window.WindowsContainer.Rectangle.Height)));

                var period = cashItemSeries.CashItem.historicalData.Aggregation.GetPeriod;

                List<ChartCashItemSeriesCacheScreenData> bars = cashItemSeries.ChartScreenData;
                // Pixel step between bars, truncated to an int, so any fractional part of XScale
                // is dropped on every step.
                int drawInterval = (int)window.XScale;
                // Period gating: minute and day separators appear only up to HOUR4, hour
                // separators only up to MIN15, session separators only below DAY1. Year, month and
                // week separators appear at any period.
                bool needDrawMinuteSeparators = settings.MinuteSeparatorSettings.Visibility && period <= Period.HOUR4;
                bool needDrawDaySeparators = settings.DaySeparatorSettings.Visibility && period <= Period.HOUR4;
                bool needDrawHourSeparators = settings.HourSeparatorSettings.Visibility && period <= Period.MIN15;
                bool needDrawYearSeparators = settings.YearSeparatorSettings.Visibility;
                bool needDrawMonthSeparators = settings.MonthSeparatorSettings.Visibility;
                bool needDrawWeekSeparators = settings.WeekSeparatorSettings.Visibility;
                bool needDrawSessionSeparators = settings.SessionSeparatorSettings.Visibility && period < Period.DAY1;
                int curX = window.ClientRectangle.Right;
                // Label row top, one pixel lower than 17 above the main window's bottom; for
                // example, a Bottom of 600 gives 584.
                int curY = chart.MainWindow.ClientRectangle.Bottom - 17 + 1;
                // Iterates from the newest bar back. With Right = 800 and XScale = 6, the last bar
                // lands at x = 794 and the one before it at 788.
                for (int i = bars.Count - 1; i >= 0; --i)
                {
                    curX = curX - drawInterval;
                    ChartCashItemSeriesCacheScreenData bar = bars[i];

                    DateTime dt = bars[i].DateTime;
                    // Default 17x17 label box centred on the bar's x (curX - 8 to curX + 8).
                    var dtRect = new Rectangle(curX - 8, curY, 17, 17);
                    ChartTimeScaleSeparatorSettings activeSeparatorSettings = null;

                    DateSeparatorType type = bar.DateSeparatorType;
                    // The cast requires ChartScreenData to be a
                    // ChartCashItemSeriesCacheScreenDataStorage; any other list type throws here
                    // and ends the walk.
                    type = ChartTimeScaleRenderer.CheckDateChangeType(type, (ChartCashItemSeriesCacheScreenDataStorage)bars, settings, bar.IsWeekSeparator);

                    // A session boundary outranks every date-change type when session separators
                    // are enabled.
                    if (bar.IsSessionSeparator && needDrawSessionSeparators)
                    {
                        activeSeparatorSettings = settings.SessionSeparatorSettings;
                    }
                    else if (type == DateSeparatorType.Year)
                    {
                        // A year change falls back to month and then to week styling when the
                        // higher levels are hidden, so the bar still gets a separator if any of
                        // them is visible.
                        if(needDrawYearSeparators)
                        {
                            activeSeparatorSettings = settings.YearSeparatorSettings;
                        }
                        else if (needDrawMonthSeparators)
                        {
                            activeSeparatorSettings = settings.MonthSeparatorSettings;
                        }
                        else if (bar.IsWeekSeparator && needDrawWeekSeparators)
                        {
                            activeSeparatorSettings = settings.WeekSeparatorSettings;
                        }
                    }
                    else if (type == DateSeparatorType.Month)
                    {
                        if(needDrawMonthSeparators)
                        {
                            activeSeparatorSettings = settings.MonthSeparatorSettings;
                        }
                        else if (bar.IsWeekSeparator && needDrawWeekSeparators)
                        {
                            activeSeparatorSettings = settings.WeekSeparatorSettings;
                        }
                    }
                    else if (type == DateSeparatorType.Week && needDrawWeekSeparators)
                    {
                        activeSeparatorSettings = settings.WeekSeparatorSettings;
                    }
                    else if (type == DateSeparatorType.Day && needDrawDaySeparators)
                    {
                        activeSeparatorSettings = settings.DaySeparatorSettings;
                    }
                    else if (type == DateSeparatorType.Hour && needDrawHourSeparators)
                    {
                        activeSeparatorSettings = settings.HourSeparatorSettings;
                    }
                    else if (type == DateSeparatorType.Minute && needDrawMinuteSeparators)
                    {
                        activeSeparatorSettings = settings.MinuteSeparatorSettings;
                    }
                    else if (type == DateSeparatorType.Session && needDrawSessionSeparators)
                    {
                        activeSeparatorSettings = settings.SessionSeparatorSettings;
                    }

                    // Bars that match no enabled level get nothing drawn.
                    if (activeSeparatorSettings != null)
                    {
                        DrawSeparator(
                            activeSeparatorSettings,
                            curX,
                            windowsContainer,
                            gr,
                            dtRect,
                            curY,
                            type,
                            bar.SessionName,
                            bar.IsSessionSeparator && needDrawSessionSeparators);
                    }
                }
            }
            finally
            {
                // Runs even if a bar throws, so the clip never leaks into later renderers sharing
                // this Graphics.
                gr.ResetClip();
            }
        }

        protected void DrawSeparator(ChartTimeScaleSeparatorSettings activeSeparatorSettings, int curXint,
                                            ChartWindowsContainerBase windowsContainer, Graphics gr, Rectangle rect,
                                            int labelY, DateSeparatorType dateSeparatorType, string sessionName, bool isSessionSeparator = false)
        {
            // Draws one line per window at the same x, from each window's client top to its
            // bottom.
            for (int i = 0; i < windowsContainer.Windows.Count; i++)
            {
                gr.DrawLine(activeSeparatorSettings.LinePen, curXint, windowsContainer.Windows[i].ClientRectangle.Y, curXint, windowsContainer.Windows[i].ClientRectangle.Bottom);
            }

            if (activeSeparatorSettings.ShowLabel)
            {
                string label = activeSeparatorSettings.LabelText;
                // Session labels use the session name and a box sized to the text. For example, a
                // measured width of 40.3 becomes 40 + 5 = 45 pixels, starting 22 pixels left of
                // the line.
                if (isSessionSeparator && !string.IsNullOrEmpty(sessionName))
                {
                    label = sessionName;

                    int sessionLabelWidth = (int)gr.MeasureString(label, settings.ScaleFont).Width + 5;
                    rect = new Rectangle(curXint - sessionLabelWidth / 2, labelY, sessionLabelWidth, 17);
                }

                gr.FillRectangle(activeSeparatorSettings.LabelBackgroundBrush, rect);
                // Top border of the label box, drawn from the separator x to the box's right edge.
                gr.DrawLine(activeSeparatorSettings.LinePen, curXint, rect.Y, rect.Right - 1, rect.Y);
                gr.DrawString(label, settings.ScaleFont, activeSeparatorSettings.LabelForegroundBrush, rect, Utils.StringFormatCenterCenter);
            }
        }
    }
}
